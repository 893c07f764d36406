' Shows a grid of issued or received CFDI receipts for a selected year, across one or more
' configured projects, and fills in a missing cancellation status for each row from a status
' lookup. It also lets the user view a receipt's PDF or XML, re-check one receipt's status, and
' open or save cancellation acknowledgements. Load calls LoadXMLConfig to build the project list,
' and searches, viewers and status checks all depend on that list. ChangeConfig99Connection
' rewrites the shared CONFIG connection settings whenever an action needs another project's
' database, and each such action switches back to ProjectCode afterwards. Acknowledgement
' downloads report through CLS_SATCancelados events, which drive a form-level wait screen via
' SetMessageToSplash and CloseSplash.
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Views.Grid.ViewInfo
Imports LORVAVEX.MINETRA
Imports LORVAVEX.MINETRA.WinForms
Imports LORVAVEX.MINETRA.Satelites.Facturak
Imports LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Facturak.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.Facturak
Imports LORVAVEX.MINETRA.Satelites.CancelaNET
Imports LORVAVEX.MINETRA.Satelites.CancelaNET.EntityObjects
Imports LORVAVEX.PROCNASA.[GLOBAL]
Imports LORVAVEX.PROCNASA.Funciones

Public Class CancellationReportForm : Inherits eBookGeneralRibbonForm

#Region "Variables"
    ''' <summary>
    ''' Project list and general settings. LoadXMLConfig sets this during Load. CargarDatos,
    ''' ChangeConfig99ConnectionByRFC and the PDF and XML viewers read it afterwards, so none of
    ''' them can run before Load has succeeded.
    ''' </summary>
    Private CancelacionConfigInfo As CLS_CancelacionConfig_Info
    ''' <summary>
    ''' Connection to return to after switching projects. Only CargarDatos sets it, from
    ''' CONFIG.ProjectCode, before its project loop. Until the first multi-project search it stays
    ''' 0, and ChangeConfig99Connection(0) leaves CONFIG unchanged.
    ''' </summary>
    Private ProjectCode As Integer
    ''' <summary>
    ''' Wait screen shared by the acknowledgement download handlers. SetMessageToSplash creates it
    ''' when needed and CloseSplash disposes it and sets it to Nothing. The PDF and XML handlers use
    ''' their own local managers instead.
    ''' </summary>
    Private splash As DevExpress.XtraSplashScreen.SplashScreenManager
    ''' <summary>The UUID whose receipt is being downloaded, opened by OnFinishedView.</summary>
    Private AcuseUUID As String
    ''' <summary>
    ''' Selects the side of the receipt. 0 uses the RFCEmisor column, the SATEmitidos download
    ''' process and the " [Clientes]" title. Any other value uses RFCReceptor, SATRecibidos and "
    ''' [Proveedores]".
    ''' </summary>
    Private TipoComprobante As Integer
#End Region

#Region "Propiedades"
    ''' <summary>
    ''' Must be set before the form loads, because the title, every query, the grid grouping and the
    ''' saved layout key all read TipoComprobante from then on.
    ''' </summary>
    Public Property _TipoComprobante As Integer
        Get
            Return TipoComprobante
        End Get
        Set(value As Integer)
            TipoComprobante = value
        End Set
    End Property
#End Region

#Region "Carga de Datos"

    ''' <summary>
    ''' Returns every receipt for the selected year from each configured project. For rows with no
    ''' Estatus yet, it looks up the status and writes it back, so each row is queried only until a
    ''' status has been stored.
    ''' </summary>
    Private Function CargarDatos() As List(Of CLS_FacturasCancelacion_Info)
        Try
            ' Integer.Parse throws on non-numeric text. The Catch below rethrows that error
            ' prefixed with "CargarDatos:".
            Dim year = Integer.Parse(YearBarEditItem.Text)
            Dim month = MonthBarEditItem.SelectedIndex + 1

            ' The range always covers the whole year, from January 1 to December 31.
            ' MonthBarEditItem plays no part in it.
            Dim FechaInicio As New Date(year, 1, 1)
            Dim FechaFin = New Date(year, 12, Date.DaysInMonth(year, 12))

            ' With one or more project entries, each project's database is searched in turn and
            ' the results are combined. With none, only the current connection is searched.
            If CancelacionConfigInfo.ProjectsConfig.Count > 0 Then
                Dim ListadoTotal As New List(Of CLS_FacturasCancelacion_Info)

                ' Records the active project first, because ChangeConfig99Connection inside the
                ' loop overwrites CONFIG.ProjectCode. The restore at the end of the loop and the
                ' one in Catch both rely on this value.
                ProjectCode = CONFIG.ProjectCode
                For Each projectinfo In CancelacionConfigInfo.ProjectsConfig
                    ' Points CONFIG at this project's databases before the business layer is
                    ' built, so the query and the status updates reach that project.
                    ChangeConfig99Connection(projectinfo.ProjectId)

                    Dim FacturasCancelacionBAL As New CLS_FacturasCancelacion_BAL
                    Dim Listado As New List(Of CLS_FacturasCancelacion_Info)
                    Listado = FacturasCancelacionBAL.GetComprobantesByRangeDate(FechaInicio, FechaFin, TipoComprobante)

                    ' A Nothing or empty result adds no rows and does not stop the loop over the
                    ' other projects.
                    If Not (Listado Is Nothing) AndAlso Listado.Count > 0 Then
                        For Each Comprobante As CLS_FacturasCancelacion_Info In Listado
                            ' A status lookup needs all four identifying values, so rows missing
                            ' any of them are skipped. A row is only looked up while its Estatus
                            ' is blank, which stops stored statuses from being queried again.
                            If Not String.IsNullOrWhiteSpace(Comprobante.RFCEmisor) AndAlso Not String.IsNullOrWhiteSpace(Comprobante.RFCReceptor) AndAlso Not String.IsNullOrWhiteSpace(Comprobante.Total) AndAlso Not String.IsNullOrWhiteSpace(Comprobante.UUID) AndAlso String.IsNullOrWhiteSpace(Comprobante.Estatus) Then
                                Dim Status = CLS_ComprobanteBAL.GetCfdiStatus(Comprobante.RFCEmisor, Comprobante.RFCReceptor, Comprobante.Total, Comprobante.UUID)
                                ' Estado is saved upper-cased as returned, e.g. "Cancelado"
                                ' becomes "CANCELADO". If the lookup returns Nothing, the row is
                                ' left unchecked and is tried again on a later search.
                                If Status IsNot Nothing Then
                                    Comprobante.Estatus = Status.Estado.ToUpper
                                    ' Saves the new status to the same project database the row
                                    ' came from, since the connection has not been switched since
                                    ' the query.
                                    FacturasCancelacionBAL.UpdateEstatusCancelacion(Comprobante)
                                End If
                            End If
                            ' Every returned row is added, whether or not its status was looked up
                            ' or found.
                            ListadoTotal.Add(Comprobante)
                        Next
                    End If
                Next

                ' Restores the connection recorded before the loop, so later actions see the
                ' starting project again.
                ChangeConfig99Connection(ProjectCode)
                Return ListadoTotal
            Else
                ' Same filtering and status refresh as the loop above, but against whatever
                ' connection CONFIG already holds. No switch or restore is done here.
                Dim FacturasCancelacionBAL As New CLS_FacturasCancelacion_BAL
                Dim Listado As New List(Of CLS_FacturasCancelacion_Info)
                Listado = FacturasCancelacionBAL.GetComprobantesByRangeDate(FechaInicio, FechaFin, TipoComprobante)

                If Not (Listado Is Nothing) AndAlso Listado.Count > 0 Then
                    For Each Comprobante As CLS_FacturasCancelacion_Info In Listado
                        If Not String.IsNullOrWhiteSpace(Comprobante.RFCEmisor) AndAlso Not String.IsNullOrWhiteSpace(Comprobante.RFCReceptor) AndAlso Not String.IsNullOrWhiteSpace(Comprobante.Total) AndAlso Not String.IsNullOrWhiteSpace(Comprobante.UUID) AndAlso String.IsNullOrWhiteSpace(Comprobante.Estatus) Then
                            Dim Status = CLS_ComprobanteBAL.GetCfdiStatus(Comprobante.RFCEmisor, Comprobante.RFCReceptor, Comprobante.Total, Comprobante.UUID)
                            If Status IsNot Nothing Then
                                Comprobante.Estatus = Status.Estado.ToUpper
                                FacturasCancelacionBAL.UpdateEstatusCancelacion(Comprobante)
                            End If
                        End If
                    Next
                End If
                Return Listado
            End If

        Catch ex As Exception
            ' Returns CONFIG to ProjectCode when any step fails, including a failure partway
            ' through the project loop, before passing the error on with a "CargarDatos:" prefix.
            ChangeConfig99Connection(ProjectCode)
            Throw New Exception(String.Format("CargarDatos: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the global CONFIG database names, credentials, license fields and the three
    ''' connection strings for a project id. Returns True only when project data with a positive Id
    ''' is found. Callers that need a different project call this before any data access and call it
    ''' again with ProjectCode afterwards.
    ''' </summary>
    Public Function ChangeConfig99Connection(ProjectId As Integer) As Boolean
        Try
            ' Zero or negative ids return False and leave CONFIG untouched. Any exception below is
            ' passed on to the caller.
            If ProjectId > 0 Then
                ' Calls LicenseServiceActive before any lookup. The same proxy also serves as the
                ' fallback lookup below.
                Dim licenseInfo As New CoreFoundation.Chk_Net.BusinessLayer.CLS_LicenseServiceProxy
                licenseInfo.LicenseServiceActive()
                Dim projectBal As New CoreFoundation.Chk_Net.BusinessLayer.CLS_Project
                Dim info =
                    projectBal.GetProjectFromSys(ProjectId)
                ' The system project table is tried first. The license service is asked only when
                ' that table has no entry for the id.
                If info Is Nothing Then
                    info = licenseInfo.GetProject(ProjectId)
                End If

                ' Data found with Id 0 or less counts as not found. CONFIG is left as it was and
                ' the method returns False.
                If info IsNot Nothing AndAlso info.Id > 0 Then
                    With CONFIG
                        .DbSystem = info.EbookDatabase
                        .DbEstuder = info.EstuderDatabase
                        .DbPass = info.PasswordDatabase
                        .ProjectName = info.ConfigurationName
                        .LicenseSerial = info.LicenseSerial
                        .LicenseObjectId = info.LicenseObjectId

                        .ProjectCode = info.Id
                        ' The three connection strings are built from each database's server,
                        ' user, password and name. The CONN_STRING_* fields below are then set to
                        ' copies of them.
                        .SystemConnectionString = LORVAVEX.PROCNASA.DataAccess.SqlHelper.BuildSQLConnectionString(info.EbookServer, info.EbookUser, info.EbookPassword, info.EbookDatabase)
                        .EstuderConnectionString = LORVAVEX.PROCNASA.DataAccess.SqlHelper.BuildSQLConnectionString(info.EstuderServer, info.EstuderUser, info.EstuderPassword, info.EstuderDatabase)
                        .PassConnectionString = LORVAVEX.PROCNASA.DataAccess.SqlHelper.BuildSQLConnectionString(info.PasswordServer, info.PasswordUser, info.PasswordPassword, info.PasswordDatabase)

                        ' Note the pairing: CONN_STRING_SIST takes the Estuder string and
                        ' CONN_STRING_BOOK takes the System string.
                        .CONN_STRING_SIST = .EstuderConnectionString
                        .CONN_STRING_PASS = .PassConnectionString
                        .CONN_STRING_BOOK = .SystemConnectionString
                    End With
                    Return True
                End If
            End If
        Catch ex As Exception
            Throw New Exception(String.Format("ChangeConfig99Connection: {0}", ex.Message))
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Switches to the project whose configured RFC matches the given value. The match uses exact,
    ''' case-sensitive string equality. Callers pass the RFCEmisor or RFCReceptor cell of the
    ''' selected row, depending on TipoComprobante.
    ''' </summary>
    Private Sub ChangeConfig99ConnectionByRFC(RFC As String)
        Dim projectconfig = CancelacionConfigInfo.ProjectsConfig.Find(Function(x) x.RFC = RFC)
        If projectconfig IsNot Nothing Then
            ChangeConfig99Connection(projectconfig.ProjectId)
        Else
            ' When no entry matches, the message depends on the number of entries. With several,
            ' the configuration is reported as incomplete. With one, the receipt is reported as
            ' not belonging to the configured company. In both cases the exception stops the
            ' caller before it reads any data.
            If CancelacionConfigInfo.ProjectsConfig.Count > 1 Then
                Throw New Exception(String.Format("No se encuentra el proyecto configurado con el RFC: {0}, revisar el XML de configuración del monitor.", RFC))
            Else
                Throw New Exception(String.Format("El comprobante con el RFCReceptor: {0} no corresponde a la compañia configurada.", RFC))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds CancelacionConfigInfo for the current project. The company RFC plus
    ''' CONFIG.ProjectCode form a one-entry default. LoadOrSaveFromFile is given a file name keyed
    ''' by project code, and its result replaces the default.
    ''' </summary>
    Public Sub LoadXMLConfig()
        Dim EmpresaBAL As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CompaniaBAL
        Dim EmpresaInfo As CLS_CompaniaInfo = EmpresaBAL.GetCompaniaInfo

        ' A missing company record stops Load. Nothing after this point runs, so
        ' CancelacionConfigInfo stays unset.
        If EmpresaInfo Is Nothing Then Throw New Exception("No se encuentra la configuración de la Empresa, primero debe configurar su RFC")

        CancelacionConfigInfo = New CLS_CancelacionConfig_Info
        ' The default entry pairs the company's own RFC with the current project, so a
        ' single-project setup always matches its own receipts in ChangeConfig99ConnectionByRFC.
        CancelacionConfigInfo.ProjectsConfig = New List(Of CancelacionConfigProjectsConfig)
        CancelacionConfigInfo.ProjectsConfig.Add(New CancelacionConfigProjectsConfig With {.RFC = EmpresaInfo.Rfc, .ProjectId = CONFIG.ProjectCode})

        CancelacionConfigInfo = CancelacionConfigInfo.LoadOrSaveFromFile(String.Format("CancelacionConfig_{0}.xml", CONFIG.ProjectCode))

        ' A result with zero or one entries is replaced by the default entry. This means a single
        ' entry read from the file always ends up with the current company's RFC and project code.
        If CancelacionConfigInfo.ProjectsConfig.Count <= 1 Then
            CancelacionConfigInfo.ProjectsConfig.Clear()
            CancelacionConfigInfo.ProjectsConfig.Add(New CancelacionConfigProjectsConfig With {.RFC = EmpresaInfo.Rfc, .ProjectId = CONFIG.ProjectCode})
        End If

        ' Only multi-project configurations reset Attemps to 0. The change is made on the
        ' in-memory object after it is loaded.
        If CancelacionConfigInfo.ProjectsConfig.Count > 1 Then
            CancelacionConfigInfo.GeneralConfig.Attemps = 0
        End If

    End Sub

    ''' <summary>
    ''' Binds the cancellation reason lookup, which shows Descripcion and stores Clave, to the help
    ''' table from the business layer. Errors are rethrown with a "ConfigureMotiveLookUpEdit :"
    ''' prefix, and Load's Catch shows them.
    ''' </summary>
    Private Sub ConfigureMotiveLookUpEdit()
        Try
            MotivoCancelacionRepositoryItemLookUpEdit.ValueMember = "Clave"
            MotivoCancelacionRepositoryItemLookUpEdit.DisplayMember = "Descripcion"

            Dim MotivoCancelacionBAL As New Satelites.Facturak.Business.CLS_CFDIMotivoCancelacionBAL
            Dim ListMotivos = MotivoCancelacionBAL.GetSimpleHelpTable

            MotivoCancelacionRepositoryItemLookUpEdit.DataSource = ListMotivos
        Catch ex As Exception
            Throw New Exception(String.Format("ConfigureMotiveLookUpEdit : {0}", ex.Message))
        End Try
    End Sub

#End Region

#Region "Operacion de formulario"

    ''' <summary>
    ''' Runs the search and binds the combined list to the grid. It then groups by the counterpart
    ''' RFC column and restores the layout saved for this form name and TipoComprobante.
    ''' bEnableEvents blocks a second search while one is running, and Finally restores it, even on
    ''' an early Exit Sub.
    ''' </summary>
    Private Sub SearchSimpleButton_Click(sender As Object, e As EventArgs) Handles SearchSimpleButton.Click
        Try
            If bEnableEvents Then
                bEnableEvents = False
                Me.Cursor = Cursors.WaitCursor

                ' CargarDatos may switch connections while it runs, but it returns with the
                ' original project restored, or throws. Either way the grid only changes if it
                ' returns.
                ComprobantesGridControl.DataSource = CargarDatos()

                If ComprobantesGridView Is Nothing AndAlso ComprobantesGridView.RowCount = 0 Then
                    If CancelacionConfigInfo.ProjectsConfig.Count = 1 Then Exit Sub
                End If

                ' Type 0 groups by the issuer column and type 1 by the receiver column, each as
                ' group level 0. Other values leave grouping unchanged.
                If TipoComprobante = 0 Then
                    EmisorGridColumn.Group()
                    EmisorGridColumn.Visible = True
                    EmisorGridColumn.GroupIndex = 0
                ElseIf TipoComprobante = 1 Then
                    ReceptorGridColumn.Group()
                    ReceptorGridColumn.Visible = True
                    ReceptorGridColumn.GroupIndex = 0
                End If

                Try
                    Dim DevExpressHelper As New Common.Classes.CLS_xtraGridControl
                    ' The saved layout is applied after the grouping above, so a stored layout can
                    ' override it. Errors while restoring are ignored, so a missing or unreadable
                    ' layout does not block the search.
                    DevExpressHelper.RestoreDevexpressLayout(Me.Name, TipoComprobante, ComprobantesGridView)
                Catch
                End Try
            End If
        Catch ex As Exception
            MessageBox.Show(String.Format("SearchSimpleButton_Click: {0}", ex.Message), "Informacion", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            bEnableEvents = True
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Prepares the form: it loads the project configuration, binds the reason lookup and sets the
    ''' filters to today. It also appends the receipt side to the title. If any step fails, a
    ''' message box is shown and the remaining steps are skipped.
    ''' </summary>
    Private Sub xCNR100010_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try
            If bEnableEvents Then
                bEnableEvents = False
                Me.Cursor = Cursors.WaitCursor

                LoadXMLConfig()

                ConfigureMotiveLookUpEdit()

                YearBarEditItem.EditValue = Date.Now.Year
                ' SelectedIndex is zero-based, so the current month number minus one is used. For
                ' example, month 3 becomes index 2, which CargarDatos turns back into 3.
                MonthBarEditItem.SelectedIndex = Date.Now.Month - 1

                FormNameBarStaticItem.Caption = Me.Name

                ' Any TipoComprobante other than 0 is labelled " [Proveedores]".
                Me.Text &= IIf(TipoComprobante = 0, " [Clientes]", " [Proveedores]")
            End If
        Catch ex As Exception
            MessageBox.Show(String.Format("xCNR100010_Load: {0}", ex.Message), "Informacion", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            bEnableEvents = True
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Saves the grid layout under the form name and TipoComprobante, the same key the search
    ''' restores from, so the two receipt sides keep separate layouts. Errors are ignored so closing
    ''' is never blocked.
    ''' </summary>
    Private Sub xCNR100010_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Try
            Dim DevExpressHelper As New Common.Classes.CLS_xtraGridControl
            DevExpressHelper.SaveDevexpressLayout(Me.Name, TipoComprobante, ComprobantesGridView)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Toggles the grid's find panel, showing it when hidden and hiding it when shown.
    ''' </summary>
    Private Sub FindBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles FindBarButtonItem.ItemClick
        Try
            If bEnableEvents Then
                bEnableEvents = False
                Me.Cursor = Cursors.WaitCursor

                If ComprobantesGridView.IsFindPanelVisible Then
                    ComprobantesGridView.HideFindPanel()
                Else
                    ComprobantesGridView.ShowFindPanel()
                End If

            End If
        Catch ex As Exception
            MessageBox.Show(String.Format("FindBarButtonItem_ItemClick: {0}", ex.Message), "Informacion", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            bEnableEvents = True
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Exports the current grid contents through the shared Excel helper, which also opens the
    ''' file.
    ''' </summary>
    Private Sub ExcelBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles ExcelBarButtonItem.ItemClick
        Try
            If bEnableEvents Then
                bEnableEvents = False
                Me.Cursor = Cursors.WaitCursor

                If Not (ComprobantesGridControl Is Nothing) Then
                    Common.Classes.CLS_Excel.ExportAndOpenExcelFile(ComprobantesGridControl)
                End If
            End If
        Catch ex As Exception
            MessageBox.Show(String.Format("ExcelBarButtonItem_ItemClick: {0}", ex.Message), "Informacion", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            bEnableEvents = True
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Opens the printable format of exactly one selected data row. It switches to that row's
    ''' project, reads the Guardata project id from that project's general configuration, and passes
    ''' it to VerFormato with the module named by DataSource. The local wait form belongs to this
    ''' handler only, and Finally disposes it.
    ''' </summary>
    Private Sub PDFBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles PDFBarButtonItem.ItemClick
        Dim splash As New DevExpress.XtraSplashScreen.SplashScreenManager(Me, GetType(WaitForm1), True, False)

        Try
            If bEnableEvents Then
                bEnableEvents = False
                Me.Cursor = Cursors.WaitCursor

                SetProgramMessage("Intentando visualizar la factura...")

                Dim ListSelected As New List(Of Integer)
                ' Group rows are left out, so a selection of one group header and one data row
                ' counts as one receipt.
                For Each i As Integer In ComprobantesGridView.GetSelectedRows
                    If Not (ComprobantesGridView.IsGroupRow(i)) Then
                        ListSelected.Add(i)
                    End If
                Next

                If ListSelected.Count = 0 Then
                    If splash.IsSplashFormVisible Then
                        splash.CloseWaitForm()
                    End If
                    MessageBox.Show("No se ha seleccionado ninguna factura para visualizar.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    ' Return still runs Finally, so bEnableEvents, the cursor, the status message
                    ' and the local wait form are restored.
                    Return
                ElseIf ListSelected.Count > 1 Then
                    If splash.IsSplashFormVisible Then
                        splash.CloseWaitForm()
                    End If
                    MessageBox.Show("Debe seleccionar solo una factura para visualizar.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                Else
                    splash.ShowWaitForm()
                    splash.SetWaitFormCaption("Espere un momento...")
                    splash.SetWaitFormDescription("Cargando Formato...")

                    Dim RowIndex = ListSelected(0)

                    ' Cells are read by row handle from the view, so the values follow the grid's
                    ' current sort and grouping.
                    Dim Uuid As String = ComprobantesGridView.GetRowCellValue(RowIndex, "UUID")
                    Dim ComprobanteBookId As String = ComprobantesGridView.GetRowCellValue(RowIndex, "ComprobanteBookId")

                    ' For issued receipts (type 0) the issuer RFC picks the project, and otherwise
                    ' the receiver RFC does. If no project matches, the exception goes to Catch
                    ' and nothing is shown.
                    Dim RfcEmisor As String = ComprobantesGridView.GetRowCellValue(RowIndex, IIf(TipoComprobante = 0, "RFCEmisor", "RFCReceptor"))
                    ChangeConfig99ConnectionByRFC(RfcEmisor)

                    Dim GeneralConfig As CLS_GeneralConfigInfo
                    Dim GeneralConfigBal As New CoreFoundation.eBOOK.BusinessLayer.Facturak.CLS_GeneralConfigBAL
                    ' Loaded after the switch, so IdGuardataProject belongs to the receipt's
                    ' project and not to the one that was active before.
                    GeneralConfig = GeneralConfigBal.LoadGeneralConfiguracion

                    Dim listModules As New Dictionary(Of MOD_Funciones.eCFDModules, Integer)

                    ' Only the Guardata entry is supplied to VerFormato, whichever module
                    ' DataSource chooses.
                    listModules.Add(MOD_Funciones.eCFDModules.Guardata, GeneralConfig.IdGuardataProject)

                    If splash.IsSplashFormVisible Then
                        splash.CloseWaitForm()
                    End If

                    Dim DataSource = CancelacionConfigInfo.GeneralConfig.DataSource
                    If Not String.IsNullOrWhiteSpace(DataSource) Then
                        ' The match ignores case. A non-empty DataSource that is none of the four
                        ' names does nothing here and shows no message.
                        Select Case DataSource.ToUpper
                            Case "AUDITANET"
                                MOD_Funciones.VerFormato(listModules, Uuid, ComprobanteBookId, MOD_Funciones.eCFDModules.AuditaNet, True)
                            Case "GUARDATA"
                                MOD_Funciones.VerFormato(listModules, Uuid, ComprobanteBookId, MOD_Funciones.eCFDModules.Guardata, True)
                            Case "VALIDANET"
                                MOD_Funciones.VerFormato(listModules, Uuid, ComprobanteBookId, MOD_Funciones.eCFDModules.ValidaNet, True)
                            Case "FACTURAK"
                                MOD_Funciones.VerFormato(listModules, Uuid, ComprobanteBookId, MOD_Funciones.eCFDModules.Facturak, True)
                        End Select
                    Else
                        MessageBox.Show("No se ha configurado el origen de datos, por tal motivo no es posible visualizar el PDF.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If

                End If

                'Regresar a la conexion original para afectar la tabla de ComprobanteCancelado
                ChangeConfig99Connection(ProjectCode)

                ' Clearing the selection after each view makes the next view start from an empty
                ' selection.
                ComprobantesGridView.ClearSelection()
            End If

        Catch ex As Exception
            ' After showing the error, the connection is returned to ProjectCode, since the
            ' failure may have happened after the project switch.
            MessageBox.Show(String.Format("PDFBarButtonItem_ItemClick: {0}", ex.Message), "Informacion", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ChangeConfig99Connection(ProjectCode)
        Finally
            bEnableEvents = True
            Me.Cursor = Cursors.Default
            SetProgramMessage(String.Empty)

            If splash.IsSplashFormVisible Then
                splash.CloseWaitForm()
            End If
            splash.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Loads the CFDI XML of one selected data row from the module named by DataSource and shows it
    ''' in the receipt viewer form. It switches to the row's project first and back to ProjectCode
    ''' afterwards. The wait form is shown before the selection is checked, and each early Return
    ''' closes it.
    ''' </summary>
    Private Sub XmlBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles XmlBarButtonItem.ItemClick
        Dim splash As New DevExpress.XtraSplashScreen.SplashScreenManager(Me, GetType(WaitForm1), True, False)

        Try
            If bEnableEvents Then
                bEnableEvents = False
                Me.Cursor = Cursors.WaitCursor

                splash.ShowWaitForm()
                splash.SetWaitFormCaption("Espere un momento...")
                splash.SetWaitFormDescription("Cargando Xml del comprobante...")
                SetProgramMessage("Cargando Xml...")

                Dim ListSelected As New List(Of Integer)
                For Each i As Integer In ComprobantesGridView.GetSelectedRows
                    If Not (ComprobantesGridView.IsGroupRow(i)) Then
                        ListSelected.Add(i)
                    End If
                Next

                If ListSelected.Count = 0 Then
                    If splash.IsSplashFormVisible Then
                        splash.CloseWaitForm()
                    End If
                    MessageBox.Show("No se ha seleccionado ninguna factura para visualizar.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                ElseIf ListSelected.Count > 1 Then
                    If splash.IsSplashFormVisible Then
                        splash.CloseWaitForm()
                    End If
                    MessageBox.Show("Debe seleccionar solo una factura para visualizar", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If

                Dim RowIndex = ListSelected(0)

                Dim RfcEmisor As String = ComprobantesGridView.GetRowCellValue(RowIndex, IIf(TipoComprobante = 0, "RFCEmisor", "RFCReceptor"))
                Dim Uuid As String = ComprobantesGridView.GetRowCellValue(RowIndex, "UUID")
                ' Converted to Integer on assignment. An empty or non-numeric cell throws, and
                ' Catch reports it.
                Dim ComprobanteBookId As Integer = ComprobantesGridView.GetRowCellValue(RowIndex, "ComprobanteBookId")

                ChangeConfig99ConnectionByRFC(RfcEmisor)

                Dim GeneralConfig As CLS_GeneralConfigInfo
                Dim GeneralConfigBal As New CoreFoundation.eBook.BusinessLayer.Facturak.CLS_GeneralConfigBAL
                GeneralConfig = GeneralConfigBal.LoadGeneralConfiguracion

                Dim listModules As New Dictionary(Of MOD_Funciones.eCFDModules, Integer)

                listModules.Add(MOD_Funciones.eCFDModules.Guardata, GeneralConfig.IdGuardataProject)

                Dim DataSource = CancelacionConfigInfo.GeneralConfig.DataSource
                If Not String.IsNullOrWhiteSpace(DataSource) Then
                    ' An unrecognised DataSource leaves xmlData empty, and the viewer below still
                    ' opens with that empty XML.
                    Dim xmlData As String = String.Empty
                    Select Case DataSource.ToUpper
                        Case "AUDITANET"
                            xmlData = MOD_Funciones.GetXml(listModules, Uuid, ComprobanteBookId, MOD_Funciones.eCFDModules.AuditaNet, True)
                        Case "GUARDATA"
                            xmlData = MOD_Funciones.GetXml(listModules, Uuid, ComprobanteBookId, MOD_Funciones.eCFDModules.Guardata, True)
                        Case "VALIDANET"
                            xmlData = MOD_Funciones.GetXml(listModules, Uuid, ComprobanteBookId, MOD_Funciones.eCFDModules.ValidaNet, True)
                        Case "FACTURAK"
                            xmlData = MOD_Funciones.GetXml(listModules, Uuid, ComprobanteBookId, MOD_Funciones.eCFDModules.Facturak, True)
                    End Select

                    If splash.IsSplashFormVisible Then
                        splash.CloseWaitForm()
                    End If

                    ' The viewer receives a new CLS_ComprobanteInfo that carries only the XML
                    ' text. ShowDialog blocks until it closes, and only then is the connection
                    ' restored.
                    Dim xfrm As New eFacturasWinForms.xFEC750010(New CLS_ComprobanteInfo With {.CFDXML = xmlData})
                    xfrm.StartPosition = FormStartPosition.CenterParent
                    xfrm.ShowDialog()

                Else
                    MessageBox.Show("No se ha configurado el origen de datos, por tal motivo no es posible visualizar el XML.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If

                'Regresar a la conexion original para afectar la tabla de ComprobanteCancelado
                ChangeConfig99Connection(ProjectCode)

                ComprobantesGridView.ClearSelection()
            End If
        Catch ex As Exception
            MessageBox.Show(String.Format("XmlBarButtonItem_ItemClick: {0}", ex.Message), "Informacion", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ChangeConfig99Connection(ProjectCode)
        Finally
            bEnableEvents = True
            Me.Cursor = Cursors.Default
            SetProgramMessage(String.Empty)

            If splash.IsSplashFormVisible Then
                splash.CloseWaitForm()
            End If
            splash.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Shows an explanation of the cancellation status code when the mouse is over a cell of the
    ''' EstatusCancelacionGridColumn column. The texts match the glossary entries, and codes 2, 3,
    ''' 4, 5, 7 and 8 each have one.
    ''' </summary>
    Private Sub ConceptoToolTipController_GetActiveObjectInfo(sender As Object, e As DevExpress.Utils.ToolTipControllerGetActiveObjectInfoEventArgs) Handles ConceptoToolTipController.GetActiveObjectInfo
        Try
            If ComprobantesGridView.RowCount = 0 Then Exit Sub

            Dim info As DevExpress.Utils.ToolTipControlInfo = Nothing
            ' GetViewAt returns Nothing over areas with no view, and the handler exits there
            ' without setting a tooltip.
            Dim View As GridView = TryCast(ComprobantesGridControl.GetViewAt(e.ControlMousePosition), GridView)

            If View Is Nothing Then Exit Sub

            Dim hit As GridHitInfo = View.CalcHitInfo(e.ControlMousePosition)
            If hit.InRowCell AndAlso hit.Column.Name.Equals("EstatusCancelacionGridColumn") Then

                ' The cell value is converted to Integer. A blank or non-numeric value throws and
                ' is shown by the Catch below.
                Dim Estatus As Integer = View.GetRowCellValue(hit.RowHandle, hit.Column)
                Dim cadena As String = String.Empty

                Dim gv As GridView = TryCast(View, GridView)
                Dim info1 As GridHitInfo = gv.CalcHitInfo(e.ControlMousePosition)
                ' Codes not listed leave cadena empty. The tooltip object is still created, but
                ' with empty text.
                Select Case CInt(Estatus)
                    Case 2
                        cadena = "Significa cuando el CFDI se cancelo sin necesidad de la autorización del receptor, este tendrá el estado de <<Cancelado>> y un estatus de cancelación de <<Cancelado sin aceptación>>."
                    Case 3
                        cadena = "Significa que se Acepta la cancelación. Se cancela el CFDI y se genera acuse."
                    Case 4
                        cadena = "Significa que se Acepta la cancelación. Se cancela el CFDI y se genera acuse. El usuario hizo clic en el botón aceptar cancelación."

                    Case 5
                        cadena = "Si el RECEPTOR no atiende la solicitud: se cancela cambiando el estatus a <<Cancelado Plazo Vencido>> (Aceptación ficta)."
                    Case 7
                        cadena = "Significa que el receptor rechaza la cancelación, no se cancela el CFDI y el estatus cambia a <<Solicitud Rechazada>>."
                    Case 8
                        cadena = "Significa que el receptor rechaza la cancelación, no se cancela el CFDI y el estatus cambia a <<Solicitud Rechazada>>. El usuario hizo clic sobre el botón rechazar cancelación."

                End Select

                If info1.HitTest = GridHitTest.RowCell Or info1.HitTest = GridHitTest.RowIndicator Then
                    ' The tooltip object is identified by hit-test kind plus row handle, for
                    ' example "RowCell5". The tooltip is therefore treated as a new one when the
                    ' mouse moves to another row.
                    Dim returnValue As Object = info1.HitTest.ToString() & info1.RowHandle.ToString()
                    info = New DevExpress.Utils.ToolTipControlInfo(returnValue, cadena)
                End If

                If info IsNot Nothing Then
                    e.Info = info
                End If
            End If
        Catch ex As Exception
            MessageBox.Show(String.Format("ConceptoToolTipController_GetActiveObjectInfo: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    ''' <summary>
    ''' Shows a fixed glossary of the six cancellation statuses, in the same order as the tooltip
    ''' codes. Unlike the other handlers, it rethrows errors instead of showing them.
    ''' </summary>
    Private Sub GlosarioBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles GlosarioBarButtonItem.ItemClick
        Try
            Dim Mensaje As String = $"CANCELADOS: {Environment.NewLine}"
            Mensaje = $"{Mensaje}{Environment.NewLine}"
            Mensaje = $"{Mensaje}- CANCELADO SIN ACEPTACIÓN: Significa cuando el CFDI se cancelo sin necesidad de la autorización del receptor, este tendrá el estado de <<Cancelado>> y un estatus de cancelación de <<Cancelado sin aceptación>>.{Environment.NewLine}{Environment.NewLine}"
            Mensaje = $"{Mensaje}- CANCELADO CON ACEPTACIÓN: Significa que se Acepta la cancelación. Se cancela el CFDI y se genera acuse. {Environment.NewLine}{Environment.NewLine}"
            Mensaje = $"{Mensaje}- ACEPTACIÓN CANCELACIÓN: Significa que se Acepta la cancelación. Se cancela el CFDI y se genera acuse. El usuario hizo clic en el botón aceptar cancelación. {Environment.NewLine}{Environment.NewLine}"
            Mensaje = $"{Mensaje}- PLAZO VENCIDO: Si el RECEPTOR no atiende la solicitud: se cancela cambiando el estatus a <<Cancelado Plazo Vencido>> (Aceptación ficta). {Environment.NewLine}{Environment.NewLine}"
            Mensaje = $"{Mensaje}- SOLICITUD RECHAZADA: Significa que el receptor rechaza la cancelación, no se cancela el CFDI y el estatus cambia a <<Solicitud Rechazada>>. {Environment.NewLine}{Environment.NewLine}"
            Mensaje = $"{Mensaje}- RECHAZO CANCELACIÓN: Significa que el receptor rechaza la cancelación, no se cancela el CFDI y el estatus cambia a <<Solicitud Rechazada>>. El usuario hizo clic sobre el botón rechazar cancelación. {Environment.NewLine}"

            MessageBox.Show(Mensaje, "Glosario de términos", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            Throw New Exception(String.Format("GlosarioBarButtonItem_ItemClick: {0}", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Opens the final cancellation acknowledgement of the focused row. A stored file is opened at
    ''' once. Otherwise, when a cancellation record exists and has no acknowledgement yet, a
    ''' download is started for that one UUID. The download runs without waiting, and OnFinishedView
    ''' opens the file when it is done.
    ''' </summary>
    Private Sub AcuseCancelacionBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles AcuseCancelacionBarButtonItem.ItemClick
        Try
            If bEnableEvents Then
                bEnableEvents = False
                Me.Cursor = Cursors.WaitCursor

                ' Exit Sub here and below still runs Finally, which re-enables events and resets
                ' the cursor.
                If ComprobantesGridView.SelectedRowsCount = 0 Then
                    MessageBox.Show("Debe seleccionar un registro", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If

                If ComprobantesGridView.GetSelectedRows.Length > 1 Then
                    ' Group rows selected with a single data row are accepted; two or more data
                    ' rows are rejected.
                    Dim count As Integer = 0
                    For Each i As Integer In ComprobantesGridView.GetSelectedRows
                        count += IIf(ComprobantesGridView.IsGroupRow(i) = False, 1, 0)
                    Next
                    If count > 1 Then
                        MessageBox.Show("Debe seleccionar un solo registro", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Exit Sub
                    End If
                End If

                ' The UUID is taken from the focused row, not from the selection that was checked
                ' above.
                If OpenFile(ComprobantesGridView.GetRowCellValue(ComprobantesGridView.FocusedRowHandle, "UUID")) Then

                    Exit Sub
                End If

                '--Funcion para obtener el archivo-Retorna la ruta donde se encuentra el XML dentro de carpeta [Temp] pdf

                Dim FacturasCancelacionBal As New CLS_FacturasCancelacion_BAL

                Dim UUID As String = ComprobantesGridView.GetRowCellValue(ComprobantesGridView.FocusedRowHandle, "UUID")
                ' The record is read again here because OpenFile returned False. Either there is
                ' no record, there is no stored acknowledgement, or its file is missing.
                Dim CancelacionInfo As CLS_FacturasCancelacion_Info = FacturasCancelacionBal.GetCancelacionInfo(UUID)

                ' A missing record ends the handler with no download and no message.
                If Not (CancelacionInfo Is Nothing) Then
                    If Not String.IsNullOrWhiteSpace(CancelacionInfo.AcuseCancelacionFinal) Then
                        ' Reached when the record names an acknowledgement that OpenFile could not
                        ' open. The file is opened only if GetFile now returns a path that exists.
                        Dim FilePath As String = FacturasCancelacionBal.GetFile(CancelacionInfo.Id, "AcuseCancelacionFinal")

                        If Not String.IsNullOrWhiteSpace(FilePath) AndAlso IO.File.Exists(FilePath) Then Process.Start(FilePath)

                    Else
                        'Realizar descarga
                        Dim DescargasCanceladas As New Satelites.CancelaNET.Classes.CLS_SATCancelados
                        ' Both dates are Date.MinValue and UUIDS holds the single UUID, so the
                        ' download targets that receipt.
                        DescargasCanceladas.InitialDate = Date.MinValue
                        DescargasCanceladas.EndDate = Date.MinValue
                        DescargasCanceladas.UUIDS = New List(Of String) From {UUID}
                        DescargasCanceladas.CurrentProcess = IIf(_TipoComprobante = 0, Satelites.CancelaNET.Classes.CLS_SATCancelados.Process.SATEmitidos, Satelites.CancelaNET.Classes.CLS_SATCancelados.Process.SATRecibidos)
                        DescargasCanceladas.DownloadPath = String.Empty
                        DescargasCanceladas.IsKeepFiles = False
                        ' WaitForFinish False lets Start return at once, and the Finally block
                        ' re-enables events while the download continues. Completion and errors
                        ' arrive through the handlers attached below.
                        DescargasCanceladas.WaitForFinish = False
                        AddHandler DescargasCanceladas.OnProgressChanged, AddressOf OnProgressChanged
                        AddHandler DescargasCanceladas.OnFinished, AddressOf OnFinishedView
                        AddHandler DescargasCanceladas.OnError, AddressOf OnError
                        SetMessageToSplash("Descargando acuses", "Por favor espere...")
                        ' Stored before Start so that OnFinishedView can read it when the download
                        ' completes.
                        AcuseUUID = UUID
                        DescargasCanceladas.Start()
                        Exit Sub
                    End If
                End If

            End If
        Catch ex As Exception
            MessageBox.Show(String.Format("AcuseCancelacionBarButtonItem_ItemClick: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            bEnableEvents = True
            Me.Cursor = Cursors.Default

        End Try
    End Sub

    ''' <summary>
    ''' Puts the acknowledgements of all selected data rows in a folder the user chooses. Rows whose
    ''' acknowledgement is already stored are passed to MoveToDirectory. All other rows, including
    ''' those with no cancellation record, are collected and downloaded together into that folder.
    ''' Finally always calls CloseSplash, so the shared wait screen is disposed when the handler
    ''' ends.
    ''' </summary>
    Private Sub SaveAcuseBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles SaveAcuseBarButtonItem.ItemClick
        Try
            If bEnableEvents Then
                bEnableEvents = False
                Me.Cursor = Cursors.WaitCursor

                If ComprobantesGridView.SelectedRowsCount <= 0 Then
                    MessageBox.Show("Debe seleccionar un registro", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If

                Dim dialog As New FolderBrowserDialog
                ' Cancelling the folder dialog skips all work, and Finally still runs.
                If dialog.ShowDialog = DialogResult.OK Then

                    Dim UUIDS As New List(Of String)
                    '--Funcion para obtener el archivo-Retorna la ruta donde se encuentra el XML dentro de carpeta [Temp] pdf
                    Dim FacturasCancelacionBal As New CLS_FacturasCancelacion_BAL

                    For Each i As Integer In ComprobantesGridView.GetSelectedRows
                        ' Called once per selected row. It creates and shows the shared wait form
                        ' on the first call and only updates the text after that.
                        SetMessageToSplash("Por favor, espere un momento...", "Guardado acuse")

                        If ComprobantesGridView.IsGroupRow(i) Then
                            Continue For
                        End If

                        Dim UUID As String = ComprobantesGridView.GetRowCellValue(i, "UUID")
                        ' This reads the record through the current CONFIG connection. Unlike the
                        ' viewers, it does not switch projects by RFC.
                        Dim CancelacionInfo As CLS_FacturasCancelacion_Info = FacturasCancelacionBal.GetCancelacionInfo(UUID)

                        If Not (CancelacionInfo Is Nothing) Then
                            If Not String.IsNullOrWhiteSpace(CancelacionInfo.AcuseCancelacionFinal) Then
                                Dim FilePath As String = FacturasCancelacionBal.GetFile(CancelacionInfo.Id, "AcuseCancelacionFinal")
                                LORVAVEX.PROCNASA.BusinessLayer.CLS_FileAccess.MoveToDirectory(FilePath, dialog.SelectedPath)
                                Continue For
                            End If
                        End If

                        ' Reached for rows without a record or without a stored acknowledgement.
                        ' Each UUID is added once per selected row.
                        UUIDS.Add(UUID)
                    Next

                    If Not (UUIDS Is Nothing) AndAlso UUIDS.Count > 0 Then

                        Dim DescargasCanceladas As New Satelites.CancelaNET.Classes.CLS_SATCancelados
                        DescargasCanceladas.InitialDate = Date.MinValue
                        DescargasCanceladas.EndDate = Date.MinValue
                        DescargasCanceladas.UUIDS = UUIDS
                        DescargasCanceladas.CurrentProcess = IIf(_TipoComprobante = 0, Satelites.CancelaNET.Classes.CLS_SATCancelados.Process.SATEmitidos, Satelites.CancelaNET.Classes.CLS_SATCancelados.Process.SATRecibidos)
                        DescargasCanceladas.DownloadPath = dialog.SelectedPath
                        DescargasCanceladas.IsKeepFiles = True
                        ' Unlike the single-file download, this one keeps the files and sets
                        ' WaitForFinish True, so the results stay in the chosen folder.
                        DescargasCanceladas.WaitForFinish = True

                        AddHandler DescargasCanceladas.OnProgressChanged, AddressOf OnProgressChanged
                        AddHandler DescargasCanceladas.OnFinished, AddressOf OnFinished
                        AddHandler DescargasCanceladas.OnError, AddressOf OnError
                        SetMessageToSplash("Descargando acuses", "Por favor espere...")
                        DescargasCanceladas.Start()
                    Else
                        ' When every selected row was already stored, or only group rows were
                        ' selected, nothing is downloaded and completion is reported straight
                        ' away.
                        MessageBox.Show("Finalizado Correctamente", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If


                End If

            End If

        Catch ex As Exception
            MessageBox.Show($"SaveAcuseBarButtonItem_ItemClick:{ex.Message}", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            bEnableEvents = True
            Me.Cursor = Cursors.Default
            CloseSplash()
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when a cancellation record exists, it names an acknowledgement, GetFile
    ''' returns a non-blank path and that file exists on disk. In that case it also starts the file
    ''' with Process.Start. In every other case it returns False and opens nothing. Errors are
    ''' rethrown with an "OpenFile:" prefix.
    ''' </summary>
    Private Function OpenFile(UUID As String) As Boolean
        Try
            Dim FacturasCancelacionBal As New CLS_FacturasCancelacion_BAL
            Dim CancelacionInfo As CLS_FacturasCancelacion_Info = FacturasCancelacionBal.GetCancelacionInfo(UUID)

            If Not (CancelacionInfo Is Nothing) Then
                If Not String.IsNullOrWhiteSpace(CancelacionInfo.AcuseCancelacionFinal) Then
                    Dim FilePath As String = FacturasCancelacionBal.GetFile(CancelacionInfo.Id, "AcuseCancelacionFinal")

                    If Not String.IsNullOrWhiteSpace(FilePath) AndAlso IO.File.Exists(FilePath) Then
                        Process.Start(FilePath)
                        Return True
                    End If
                End If
            End If
        Catch ex As Exception
            Throw New Exception($"OpenFile: {ex.Message}")
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Passes the downloader's progress text to the shared wait form, creating and showing the form
    ''' if it is closed.
    ''' </summary>
    Private Sub OnProgressChanged(sender As Object, e As Satelites.CancelaNET.Classes.CLS_WebBrowser.ProgressEventArgs)
        Me.SetMessageToSplash(e.Caption, e.Description)
    End Sub

    ''' <summary>
    ''' Reads the error text from the sender, so this handler expects to be attached only to
    ''' CLS_SATCancelados instances.
    ''' </summary>
    Private Sub OnError(sender As Object, e As EventArgs)
        CloseSplash()
        ' The wait form is closed first so it does not remain on screen behind the error.
        MessageBox.Show($"OnError: {CType(sender, Satelites.CancelaNET.Classes.CLS_SATCancelados).ErrorMessage}", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Completion handler for the multi-file save. The files are already in the chosen folder, so
    ''' it only closes the wait form and confirms.
    ''' </summary>
    Private Sub OnFinished(sender As Object, e As EventArgs)
        Try
            CloseSplash()
            MessageBox.Show("Finalizado Correctamente", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show($"OnFinished: {ex.Message}", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    ''' <summary>
    ''' Completion handler for the single acknowledgement download. It closes the wait form and then
    ''' tries to open the downloaded file through OpenFile. If OpenFile finds no file, nothing
    ''' opens, but the success message is still shown.
    ''' </summary>
    Private Sub OnFinishedView(sender As Object, e As EventArgs)
        Try
            CloseSplash()
            ' This opens the UUID captured when the download started, not the row that has focus
            ' when it finishes.
            OpenFile(AcuseUUID)
            MessageBox.Show("Finalizado Correctamente", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show($"OnFinished: {ex.Message}", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    ''' <summary>
    ''' Creates the form-level wait manager the first time it is needed, or again after CloseSplash
    ''' has cleared it, then shows it and sets both text lines. Repeated calls reuse the visible
    ''' form instead of opening another.
    ''' </summary>
    Private Sub SetMessageToSplash(Caption As String, Description As String)
        If splash Is Nothing Then
            splash = New DevExpress.XtraSplashScreen.SplashScreenManager(Me, GetType(WaitForm1), False, False)
        End If

        If Not splash.IsSplashFormVisible Then
            splash.ShowWaitForm()
        End If
        splash.SetWaitFormCaption(Caption)
        splash.SetWaitFormDescription(Description)
    End Sub

    ''' <summary>
    ''' Closes and disposes the shared wait manager and sets it to Nothing, so the next
    ''' SetMessageToSplash call builds a new one. It does nothing when no manager exists, so calling
    ''' it twice does no harm.
    ''' </summary>
    Private Sub CloseSplash()
        If Not (splash Is Nothing) Then
            If splash.IsSplashFormVisible Then
                splash.CloseWaitForm()
            End If
            splash.Dispose()
            splash = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Re-queries the status of one selected receipt in that receipt's project database and saves
    ''' the result. It then shows every returned field. bEnableEvents is checked before the Try, so
    ''' an ignored click never reaches the Finally block, which re-enables events and restores
    ''' ProjectCode.
    ''' </summary>
    Private Sub StatusBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles StatusBarButtonItem.ItemClick
        If Not bEnableEvents Then Exit Sub
        bEnableEvents = False

        Try
            Dim ListSelected As New List(Of Integer)
            For Each i As Integer In ComprobantesGridView.GetSelectedRows
                If Not (ComprobantesGridView.IsGroupRow(i)) Then
                    ListSelected.Add(i)
                End If
            Next

            If ListSelected.Count = 0 Then
                MessageBox.Show("No ha seleccionado un comprobante.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            ElseIf ListSelected.Count > 1 Then
                MessageBox.Show("Debe seleccionar solo un comprobante.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            Else
                Dim RowIndex = ListSelected(0)

                Dim RfcEmisor As String = ComprobantesGridView.GetRowCellValue(RowIndex, IIf(TipoComprobante = 0, "RFCEmisor", "RFCReceptor"))
                ChangeConfig99ConnectionByRFC(RfcEmisor)

                Dim BusinessLayer As New CLS_FacturasCancelacion_BAL
                ' The record is loaded by the grid's Id column after the project switch, so the Id
                ' is looked up in the receipt's own project database.
                Dim CancelacionInfo As CLS_FacturasCancelacion_Info = BusinessLayer.GetEntityObject(ComprobantesGridView.GetRowCellValue(RowIndex, "Id"))

                If CancelacionInfo Is Nothing Then
                    MessageBox.Show("Ocurrió un conflicto al buscar el comprobante, verifique que el comprobante se encuentre guardado en el sistema.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If

                ' Only the two RFCs and the UUID are checked here. Total is passed to the lookup
                ' as stored.
                If String.IsNullOrWhiteSpace(CancelacionInfo.RFCEmisor) OrElse String.IsNullOrWhiteSpace(CancelacionInfo.RFCReceptor) OrElse String.IsNullOrWhiteSpace(CancelacionInfo.UUID) Then
                    MessageBox.Show("Es necesario que el comprobante tenga los siguientes datos: RFCEmisor, RFCReceptor, Total, UUID. Verifique e intente nuevamente.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                Else
                    ' Using disposes this separate wait manager even when the lookup or the save
                    ' throws.
                    Using loading As New DevExpress.XtraSplashScreen.SplashScreenManager(ParentForm(), GetType(WaitForm1), False, False)
                        loading.ShowWaitForm()
                        loading.SetWaitFormCaption("Espere un momento...")
                        loading.SetWaitFormDescription("Consultando estatus de comprobante")

                        Dim Status = CLS_ComprobanteBAL.GetCfdiStatus(CancelacionInfo.RFCEmisor, CancelacionInfo.RFCReceptor, CancelacionInfo.Total, CancelacionInfo.UUID)

                        ' A failed lookup is recorded as NO_ENCONTRADO, and the dialog then shows
                        ' that placeholder with its other fields empty.
                        If Status Is Nothing Then Status = New CLS_CfdiStatusInfo With {.Estado = "NO_ENCONTRADO"}

                        If String.IsNullOrWhiteSpace(Status.EstatusCancelacion) Then
                            ' A blank cancellation status is turned into an empty string so
                            ' GetEnumEstatusCancelacion always gets a string. The mapped value
                            ' goes into EstatusCancelacion before the Estatus rules below run.
                            Status.EstatusCancelacion = String.Empty
                        End If
                        CancelacionInfo.EstatusCancelacion = CLS_CancelacionCFDI.GetEnumEstatusCancelacion(Status.EstatusCancelacion)

                        Dim IsCancelado As Boolean = Status.Estado.Trim().ToUpper() = "CANCELADO"

                        ' Estatus is chosen in order: VIGENTE by default, then NO_ENCONTRADO if
                        ' the normalised Estado matches, then CANCELADO, which overrides both. For
                        ' example, " No Encontrado " is trimmed, upper-cased and has its spaces
                        ' replaced, giving "NO_ENCONTRADO".
                        CancelacionInfo.Estatus = "VIGENTE"
                        If RemoveSpecialCharacters(Status.Estado.Trim().ToUpper().Replace(" ", "_")) = "NO_ENCONTRADO" Then
                            CancelacionInfo.Estatus = "NO_ENCONTRADO"
                        End If

                        If IsCancelado Then
                            ' Only a cancelled result updates FechaCancelacion and
                            ' MotivoCancelacion. Other results keep the values already stored on
                            ' the record.
                            CancelacionInfo.FechaCancelacion = Now
                            CancelacionInfo.MotivoCancelacion = Status.EstatusCancelacion
                            CancelacionInfo.Estatus = "CANCELADO"

                            ' For SinRespuesta the 72-hour note is appended to the status text.
                            ' For example, a status "X" becomes "X. No se respondió antes de
                            ' 72hrs", and an empty status gives the note alone.
                            If CancelacionInfo.EstatusCancelacion = CLS_ComprobanteInfo.eEstatusCancelacion.SinRespuesta Then
                                If Not String.IsNullOrWhiteSpace(CancelacionInfo.MotivoCancelacion) Then
                                    CancelacionInfo.MotivoCancelacion &= ". "
                                End If
                                CancelacionInfo.MotivoCancelacion &= "No se respondió antes de 72hrs"
                            End If
                        End If

                        ' Saved through the receipt's project connection. The Finally block
                        ' restores ProjectCode only after this save.
                        BusinessLayer.UpdateEstatusCancelacion(CancelacionInfo)

                        ' The wait form is closed before the result dialog so it does not stay on
                        ' top of it.
                        loading.CloseWaitForm()
                        If Status Is Nothing Then
                            MessageBox.Show("No fue posible obtener un estatus.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Else
                            With Status
                                MessageBox.Show($"RfcEmisor: {.RfcEmisor}{vbCrLf}RfcReceptor: {.RfcReceptor}{vbCrLf}Total: {.Total}{vbCrLf}UUID: {.UUID}{vbCrLf}CodigoEstatus: {.CodigoEstatus}{vbCrLf}Estado: {.Estado}{vbCrLf}EsCancelable: {.EsCancelable}{vbCrLf}EstatusCancelacion: {.EstatusCancelacion}", "Estatus CFDI", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            End With
                        End If
                    End Using
                End If

            End If

        Catch ex As Exception
            MessageBox.Show($"StatusBarButtonItem_ItemClick: {ex.Message}", "Información", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Finally
            bEnableEvents = True
            ChangeConfig99Connection(ProjectCode)
        End Try

    End Sub

#End Region

End Class
