' Lists a year's CFDI receipts, either issued or received depending on TipoComprobante, and fills
' in any blank status by asking the SAT status service and saving the answer. It also lets the
' user view a receipt's PDF or XML, check its status again, and open or download cancellation
' acknowledgements. Several projects can be served: CargarDatos and each row action point
' [GLOBAL].CONFIG at another project through ChangeConfig99Connection and then return to
' ProjectCode. LoadXMLConfig must run, as Load does, before any search or row action, because
' those read CancelacionConfigInfo. Acknowledgement downloads report back through events that
' share the splash and AcuseUUID fields.
Imports DevExpress.Utils
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Views.Grid.ViewInfo
Imports DevExpress.XtraSplashScreen
Imports LORVAVEX.MINETRA.CoreFoundation.CHK_NET.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.Chk_Net.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.Facturak
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.Facturak
Imports LORVAVEX.MINETRA.Satelites.CancelaNET.Classes
Imports LORVAVEX.MINETRA.Satelites.CancelaNET.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Facturak
Imports LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Facturak.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Facturak.eFacturasWinForms
Imports LORVAVEX.MINETRA.WinForms
Imports LORVAVEX.MINETRA.WinForms.Common.Classes
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.BusinessLayer
Imports LORVAVEX.PROCNASA.DataAccess

Public Class xCNR100012


    ''' <summary>
    ''' Built by LoadXMLConfig. Once that returns, ProjectsConfig holds at least one entry. The
    ''' field is Nothing before Load runs, so CargarDatos, ChangeConfig99ConnectionByRFC and the PDF
    ''' and XML actions cannot work until LoadXMLConfig has succeeded.
    ''' </summary>
    Private CancelacionConfigInfo As CLS_CancelacionConfig_Info

    ''' <summary>
    ''' The project that [GLOBAL].CONFIG pointed at when the last search started. Every restore call
    ''' switches back to it. It stays 0 until the first search, and ChangeConfig99Connection(0)
    ''' changes nothing.
    ''' </summary>
    Private ProjectCode As Integer

    ''' <summary>
    ''' Shared wait form for the acknowledgement downloads. SetMessageToSplash creates and shows it;
    ''' CloseSplash disposes it and sets it back to Nothing. The PDF and XML handlers declare a
    ''' local splash of the same name, which hides this field inside them.
    ''' </summary>
    Private splash As SplashScreenManager
    ''' <summary>The UUID whose receipt is being downloaded, opened by OnFinishedView.</summary>
    Private AcuseUUID As String
    ''' <summary>
    ''' Chooses which acknowledgement OpenFile looks for: True for the request acknowledgement,
    ''' False for the final one. The two acknowledgement buttons set it before calling ShowAcuses,
    ''' and the value stays in place for AcuseCancelacionBarButtonItem afterwards.
    ''' </summary>
    Private isAcuseSolicitud As Boolean = False
    ''' <summary>
    ''' 0 means issued receipts: "[Clientes]" title, emitter grouping, RFCEmisor picks the project,
    ''' Emitidos download. Any other value takes the receptor and "[Proveedores]" branches, but
    ''' grouping is applied only for 1.
    ''' </summary>
    Private TipoComprobante As Integer

    ''' <summary>
    ''' Set this before the form loads, because Load adds the title suffix from the value once.
    ''' </summary>
    Public Property _TipoComprobante() As Integer
        Get
            Return TipoComprobante
        End Get
        Set(ByVal value As Integer)
            TipoComprobante = value
        End Set
    End Property

    ''' <summary>
    ''' Queries each configured project for receipts dated from January 1 to December 31 of the year
    ''' typed in YearBarEditItem. For each receipt that has no Estatus, it asks SAT and saves the
    ''' uppercased answer. All rows are merged into one list, and the connection is switched back to
    ''' the starting project, on success and on failure.
    ''' </summary>
    Private Function CargarDatos() As List(Of Core.EntityObjects.CLS_FacturasCancelacion_Info)
        Try
            ' Text that isn't a number throws here. The Catch then wraps the error and passes it
            ' on, so the search shows a message and the grid is left unchanged.
            Dim year = Integer.Parse(YearBarEditItem.Text)
            Dim month = MonthBarEditItem.SelectedIndex + 1
            Dim firstDay = New Date(year, 1, 1)
            ' December always has 31 days, so the range is the whole year of the chosen value,
            ' whatever the month box shows.
            Dim lastDay = New Date(year, 12, Date.DaysInMonth(year, 12))
            ' LoadXMLConfig never leaves ProjectsConfig empty, so after a normal Load this branch
            ' runs, even when only one project is configured.
            If (CancelacionConfigInfo.ProjectsConfig.Count > 0) Then
                Dim Lista As New List(Of Core.EntityObjects.CLS_FacturasCancelacion_Info)
                ' Saved before the loop rewires [GLOBAL].CONFIG, so that both the normal return
                ' and the Catch can switch back to it.
                ProjectCode = CType([GLOBAL].CONFIG.ProjectCode, Integer)
                'Se recorre el arreglo de Projectos para comenzar a tener connecion en cada proyecto configurado en el XML.
                For Each projectConfig As CancelacionConfigProjectsConfig In CancelacionConfigInfo.ProjectsConfig

                    ' Each pass rewires [GLOBAL].CONFIG to that project's databases. The new
                    ' CLS_FacturasCancelacion_BAL is created only after the switch so that its
                    ' queries go to that project. The return value is not checked, so a project
                    ' that isn't found is queried on whatever connection is current.
                    ChangeConfig99Connection(projectConfig.ProjectId)
                    Dim FacturasCancelacionBAL = New Core.BusinessLayer.CLS_FacturasCancelacion_BAL
                    Dim collection As List(Of Core.EntityObjects.CLS_FacturasCancelacion_Info) = New List(Of Core.EntityObjects.CLS_FacturasCancelacion_Info)
                    ' The empty list from the line above is replaced, and the result may be
                    ' Nothing; the next check handles that case.
                    collection = FacturasCancelacionBAL.GetComprobantesByRangeDate(firstDay, lastDay, TipoComprobante)

                    If Not IsNothing(collection) AndAlso collection.Count > 0 Then
                        For Each cancelacion As Core.EntityObjects.CLS_FacturasCancelacion_Info In collection
                            ' A receipt missing any of the four values SAT needs is not looked up,
                            ' but it is still added to the list below.
                            If Not String.IsNullOrWhiteSpace(cancelacion.RFCEmisor) AndAlso
                                Not String.IsNullOrWhiteSpace(cancelacion.RFCReceptor) AndAlso
                                Not String.IsNullOrWhiteSpace(cancelacion.Total) AndAlso
                                Not String.IsNullOrWhiteSpace(cancelacion.UUID) Then
                                ' Only receipts with a blank Estatus cost a SAT call. Once a
                                ' status is saved, later searches skip the lookup, and VerifySAT
                                ' is the way to refresh that status.
                                If String.IsNullOrWhiteSpace(cancelacion.Estatus) Then
                                    Dim Status = CLS_ComprobanteBAL.GetCfdiStatus(cancelacion.RFCEmisor, cancelacion.RFCReceptor, cancelacion.Total, cancelacion.UUID)
                                    If Status IsNot Nothing Then
                                        ' Uppercasing stores, for example, "Vigente" as "VIGENTE",
                                        ' which matches the uppercase text that VerifySAT writes
                                        ' and that SaveAcuse compares against. The update uses the
                                        ' BAL created for this project, so it goes to that
                                        ' project's database.
                                        cancelacion.Estatus = Status.Estado.ToUpper
                                        FacturasCancelacionBAL.UpdateEstatusCancelacion(cancelacion)
                                    End If
                                End If
                            End If
                            ' Every returned receipt is shown, whether or not its status could be
                            ' filled.
                            Lista.Add(cancelacion)
                        Next
                    End If
                Next
                ' Returns to the starting project before the grid is bound, so later reads that
                ' don't switch again hit the original database.
                ChangeConfig99Connection(ProjectCode)
                Return Lista
            Else
                ' Single-connection path: nothing is switched. The collection is returned as it
                ' is, Nothing included.
                Dim FacturasCancelacionBAL = New Core.BusinessLayer.CLS_FacturasCancelacion_BAL
                Dim collection As List(Of Core.EntityObjects.CLS_FacturasCancelacion_Info) = New List(Of Core.EntityObjects.CLS_FacturasCancelacion_Info)
                collection = FacturasCancelacionBAL.GetComprobantesByRangeDate(firstDay, lastDay, TipoComprobante)

                If Not IsNothing(collection) AndAlso collection.Count > 0 Then
                    For Each cancelacion As Core.EntityObjects.CLS_FacturasCancelacion_Info In collection
                        If Not String.IsNullOrWhiteSpace(cancelacion.RFCEmisor) AndAlso
                            Not String.IsNullOrWhiteSpace(cancelacion.RFCReceptor) AndAlso
                            Not String.IsNullOrWhiteSpace(cancelacion.Total) AndAlso
                            Not String.IsNullOrWhiteSpace(cancelacion.UUID) Then
                            If String.IsNullOrWhiteSpace(cancelacion.Estatus) Then
                                Dim Status = CLS_ComprobanteBAL.GetCfdiStatus(cancelacion.RFCEmisor, cancelacion.RFCReceptor, cancelacion.Total, cancelacion.UUID)
                                If Status IsNot Nothing Then
                                    cancelacion.Estatus = Status.Estado.ToUpper
                                    FacturasCancelacionBAL.UpdateEstatusCancelacion(cancelacion)
                                End If
                            End If
                        End If
                    Next
                End If
                Return collection
            End If
        Catch ex As Exception
            ' Makes sure a failure partway through the loop doesn't leave [GLOBAL].CONFIG on the
            ' last project that was queried.
            ChangeConfig99Connection(ProjectCode)
            ' Only the message is kept, prefixed with the method name; the exception type and
            ' stack of the original error are lost.
            Throw New Exception(String.Format("CargarDatos: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Points every connection in [GLOBAL].CONFIG (book, estuder and password databases, license
    ''' data and ProjectCode) at the given project. It returns True only when a project with Id &gt;
    ''' 0 was found. A ProjectId of 0 or less or a missing project returns False and leaves the
    ''' settings as they were; any exception is passed on to the caller.
    ''' </summary>
    Public Function ChangeConfig99Connection(ProjectId As Integer) As Boolean
        Try
            If ProjectId > 0 Then
                ' The license service is started first because it is the fallback source of
                ' project data when the local system lookup finds nothing.
                Dim LicService As New CLS_LicenseServiceProxy()
                LicService.LicenseServiceActive()
                Dim project As CLS_ProjectInfo
                Dim projectBAL As New CLS_Project
                ' The local system table is tried first; LicService.GetProject is asked only when
                ' that returns Nothing.
                project = projectBAL.GetProjectFromSys(ProjectId)
                If project Is Nothing Then
                    project = LicService.GetProject(ProjectId)
                End If
                If Not project Is Nothing Then
                    ' A project object whose Id is 0 or less is treated like a missing one and
                    ' leaves the settings untouched.
                    If project.Id > 0 Then
                        With [GLOBAL].CONFIG
                            .DbSystem = project.EbookDatabase
                            .DbEstuder = project.EstuderDatabase
                            .DbPass = project.PasswordDatabase
                            .ProjectName = project.ConfigurationName
                            .LicenseSerial = project.LicenseSerial
                            .LicenseObjectId = project.LicenseObjectId
                            .ProjectCode = project.Id
                            ' Each of the three databases gets its own connection string, built
                            ' from that project's server, user, password and database name.
                            .SystemConnectionString = SqlHelper.BuildSQLConnectionString(project.EbookServer, project.EbookUser, project.EbookPassword, project.EbookDatabase)
                            .EstuderConnectionString = SqlHelper.BuildSQLConnectionString(project.EstuderServer, project.EstuderUser, project.EstuderPassword, project.EstuderDatabase)
                            .PassConnectionString = SqlHelper.BuildSQLConnectionString(project.PasswordServer, project.PasswordUser, project.PasswordPassword, project.PasswordDatabase)
                            '*********************************************************************
                            .CONN_STRING_SIST = .EstuderConnectionString
                            .CONN_STRING_PASS = .PassConnectionString
                            .CONN_STRING_BOOK = .SystemConnectionString
                            '*********************************************************************
                        End With
                        Return True
                    End If
                End If
            Else
                'Si llega hasta acá podemos mostrar un mensaje, pero se dejará sin funcionar por ahora.
            End If
        Catch ex As Exception
            ' Callers receive a plain Exception whose message starts with this method's name.
            Throw New Exception(String.Format("ChangeConfig99Connection: {0}", ex.Message))
        End Try
        ' Reached when ProjectId is 0 or less, when neither source knows the project, or when its
        ' Id is not positive.
        Return False
    End Function

    ''' <summary>
    ''' Finds the first configured project whose RFC equals the given one and switches to it,
    ''' ignoring the Boolean result. When no project matches, it throws, and the message depends on
    ''' how many projects are configured. The caller must switch back to ProjectCode afterwards, as
    ''' the row actions do.
    ''' </summary>
    Private Sub ChangeConfig99ConnectionByRFC(RFC As String)
        Dim Projecto As CancelacionConfigProjectsConfig = CancelacionConfigInfo.ProjectsConfig.Find(Function(x) x.RFC = RFC)

        If Projecto IsNot Nothing Then
            ChangeConfig99Connection(Projecto.ProjectId)
        Else
            ' With one entry, the RFC belongs to another company; with several, the configuration
            ' file lacks that RFC. Each case gets its own message.
            If CancelacionConfigInfo.ProjectsConfig.Count > 1 Then
                Throw New Exception($"No se encuentra el proyecto configurado con el RFC: {RFC}, revisar el XML de configuración del monitor.")
            Else
                Throw New Exception($"El comprobante con el RFCReceptor: {RFC} no corresponde a la compañia configurada.")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds a default configuration made of this company's RFC and the current project, then
    ''' hands it to LoadOrSaveFromFile under a file name keyed by the project code. For project code
    ''' 7 the file name is "CancelacionConfig_7.xml". The result then replaces
    ''' CancelacionConfigInfo.
    ''' </summary>
    Public Sub LoadXMLConfig()
        Dim companiaInfo As CLS_CompaniaInfo = New CLS_CompaniaBAL().GetCompaniaInfo()

        ' Without company data there is no RFC to match rows against, so loading stops here and
        ' Load shows the message.
        If (companiaInfo Is Nothing) Then
            Throw New Exception("No se encuentra la configuración de la Empresa, primero debe configurar su RFC")
        End If

        CancelacionConfigInfo = New CLS_CancelacionConfig_Info()
        CancelacionConfigInfo.ProjectsConfig = New List(Of CancelacionConfigProjectsConfig)()

        CancelacionConfigInfo.ProjectsConfig.Add(New CancelacionConfigProjectsConfig() With {
                .RFC = companiaInfo.Rfc,
                .ProjectId = CType([GLOBAL].CONFIG.ProjectCode, Integer)
            })

        CancelacionConfigInfo = CancelacionConfigInfo.LoadOrSaveFromFile(String.Format("CancelacionConfig_{0}.xml", [GLOBAL].CONFIG.ProjectCode))

        ' A file with zero or one project is reset to exactly the current company and project, so
        ' the RFC and ProjectId stored in a single-entry file are not used.
        If Not CancelacionConfigInfo.ProjectsConfig.Count > 1 Then
            CancelacionConfigInfo.ProjectsConfig.Clear()
            CancelacionConfigInfo.ProjectsConfig.Add(New CancelacionConfigProjectsConfig() With {
                    .RFC = companiaInfo.Rfc,
                    .ProjectId = CType([GLOBAL].CONFIG.ProjectCode, Integer)
                })
        End If

        ' Only multi-project configurations get GeneralConfig.Attemps forced to 0, which also
        ' requires GeneralConfig to be non-Nothing after loading.
        If CancelacionConfigInfo.ProjectsConfig.Count > 1 Then
            CancelacionConfigInfo.GeneralConfig.Attemps = 0
        End If
    End Sub

    ''' <summary>
    ''' bEnableEvents guards against re-entry: each handler clears it while working and sets it back
    ''' in Finally. Here the grid is bound to CargarDatos, and then the grid is grouped by the
    ''' counterpart column that suits TipoComprobante.
    ''' </summary>
    Private Sub SearchSimpleButton_Click(sender As Object, e As EventArgs) Handles SearchSimpleButton.Click
        Try
            If (bEnableEvents) Then
                bEnableEvents = False
                Me.Cursor = Cursors.WaitCursor
                Me.ComprobantesGridControl.DataSource = CargarDatos()
                If ComprobantesGridView Is Nothing AndAlso ComprobantesGridView.RowCount = 0 AndAlso Me.CancelacionConfigInfo.ProjectsConfig.Count = 1 Then
                    Exit Sub
                End If
                ' Group together with GroupIndex 0 makes that column the first grouping level.
                ' Visible is set so the column shows. For a TipoComprobante other than 0 or 1, no
                ' grouping is applied.
                If (TipoComprobante = 0) Then
                    Me.EmisorGridColumn.Group()
                    Me.EmisorGridColumn.Visible = True
                    Me.EmisorGridColumn.GroupIndex = 0
                ElseIf (TipoComprobante = 1) Then
                    Me.ReceptorGridColumn.Group()
                    Me.ReceptorGridColumn.Visible = True
                    Me.ReceptorGridColumn.GroupIndex = 0
                End If
            End If
        Catch ex As Exception
            MessageBox.Show(String.Format("SearchSimpleButton_Click: {0}", ex.Message), "Informacion", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            bEnableEvents = True
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Loads the project configuration first, then presets the year and month to the current ones
    ''' and labels the window. If LoadXMLConfig throws, the remaining setup is skipped and only the
    ''' message is shown.
    ''' </summary>
    Private Sub xCNR100012_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try
            If (bEnableEvents) Then
                bEnableEvents = False
                Me.Cursor = Cursors.WaitCursor
                LoadXMLConfig()
                YearBarEditItem.EditValue = DateTime.Now.Year
                ' SelectedIndex is zero-based, so month 1 maps to index 0 and month 12 to index
                ' 11.
                MonthBarEditItem.SelectedIndex = DateTime.Now.Month - 1
                FormNameBarStaticItem.Caption = Me.Name
                ' For example, TipoComprobante 0 appends " [Clientes]"; 1, or any other value,
                ' appends " [Proveedores]".
                Me.Text += IIf(Me.TipoComprobante = 0, " [Clientes]", " [Proveedores]")
            End If
        Catch ex As Exception
            MessageBox.Show(String.Format("xCNR100012_Load: {0}", ex.Message), "Informacion", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            bEnableEvents = True
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Saves the grid layout under the form name together with TipoComprobante, so the issued and
    ''' received variants keep separate layouts. Any error is swallowed so that saving never stops
    ''' the form from closing.
    ''' </summary>
    Private Sub xCNR100012_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Try
            Dim controlGrid = New CLS_xtraGridControl
            Call controlGrid.SaveDevexpressLayout(Me.Name, Me.TipoComprobante, Me.ComprobantesGridView)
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
                If comprobantesGridView.IsFindPanelVisible Then
                    comprobantesGridView.HideFindPanel()
                Else
                    comprobantesGridView.ShowFindPanel()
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
    ''' Exports the grid, including its current grouping and filtering, through CLS_Excel, which
    ''' also opens the file.
    ''' </summary>
    Private Sub ExcelBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles ExcelBarButtonItem.ItemClick
        Try
            If bEnableEvents Then
                bEnableEvents = False
                Me.Cursor = Cursors.WaitCursor
                If Not ComprobantesGridControl Is Nothing Then
                    Call CLS_Excel.ExportAndOpenExcelFile(Me.ComprobantesGridControl)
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
    ''' Opens the printed format of exactly one selected receipt. It reads the row's UUID, BookId
    ''' and RFC, switches to the project that owns that RFC, and loads that project's Facturak
    ''' general configuration for the Guardata project id. It then calls VerFormato with the module
    ''' named by the configured DataSource. Finally switches the connection back if it was left
    ''' elsewhere.
    ''' </summary>
    Private Sub PDFBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles PDFBarButtonItem.ItemClick
        Dim splash = New DevExpress.XtraSplashScreen.SplashScreenManager(Me, GetType(LORVAVEX.MINETRA.WinForms.WaitForm1), True, False)
        Try
            If (bEnableEvents) Then
                bEnableEvents = False
                Me.Cursor = Cursors.WaitCursor
                SetProgramMessage("Intentando visualizar la factura...")
                Dim list As List(Of Integer) = New List(Of Integer)()
                ' Group header rows can be selected too; they are filtered out so that only real
                ' receipts count toward the one-row rule.
                For Each selectedRow As Integer In Me.ComprobantesGridView.GetSelectedRows()
                    If Not Me.ComprobantesGridView.IsGroupRow(selectedRow) Then
                        list.Add(selectedRow)
                    End If
                Next

                If list.Count <= 0 Then
                    If splash.IsSplashFormVisible Then
                        splash.CloseWaitForm
                    End If

                    MessageBox.Show("No se ha seleccionado ninguna factura para visualizar.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If

                If list.Count > 1 Then
                    If splash.IsSplashFormVisible Then
                        splash.CloseWaitForm
                    End If

                    MessageBox.Show("Debe seleccionar solo una factura para visualizar.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If

                splash.ShowWaitForm()
                splash.SetWaitFormCaption("Espere un momento...")
                splash.SetWaitFormDescription("Cargando Formato...")
                Dim index = list.Item(0)
                Dim uuid = CStr(Me.ComprobantesGridView.GetRowCellValue(index, "UUID"))
                ' BookId is passed on as text here, while the XML action converts the same cell
                ' with CInt.
                Dim BookId = CStr(Me.ComprobantesGridView.GetRowCellValue(index, "ComprobanteBookId"))
                ' The RFC that identifies this company's project is the emitter for issued
                ' receipts and the receptor for received ones. That is the value matched against
                ' the RFCs in ProjectsConfig.
                Dim RFC = CStr(Me.ComprobantesGridView.GetRowCellValue(index, If(Me.TipoComprobante = 0, "RFCEmisor", "RFCReceptor")))
                ' This must come before CLS_GeneralConfigBAL is created, so the general
                ' configuration is read from the row's project and not from the starting one.
                ChangeConfig99ConnectionByRFC(RFC)
                Dim facturakGeneralConfigBAL = New Facturak.BusinessLayer.CLS_GeneralConfigBAL
                Dim generalConfig = facturakGeneralConfigBAL.LoadGeneralConfiguracion
                Dim CFDIModules = New Dictionary(Of MOD_Funciones.eCFDModules, Integer)
                ' Only the Guardata entry is added to the dictionary; it is passed along whichever
                ' module DataSource selects.
                CFDIModules.Add(MOD_Funciones.eCFDModules.Guardata, generalConfig.IdGuardataProject)
                If splash.IsSplashFormVisible Then
                    splash.CloseWaitForm
                End If

                ' DataSource comes from the configuration file loaded for the starting project, so
                ' every project uses the same source.
                Dim formatSource = CancelacionConfigInfo.GeneralConfig.DataSource

                If Not String.IsNullOrWhiteSpace(formatSource) Then
                    ' Uppercasing lets "guardata" or "Guardata" match. An unrecognized value falls
                    ' into the empty Case Else, so nothing opens and no message is shown.
                    Select Case formatSource.ToUpper
                        Case "AUDITANET"
                            MOD_Funciones.VerFormato(CFDIModules, uuid, BookId, MOD_Funciones.eCFDModules.AuditaNet, True)
                        Case "GUARDATA"
                            MOD_Funciones.VerFormato(CFDIModules, uuid, BookId, MOD_Funciones.eCFDModules.Guardata, True)
                        Case "VALIDANET"
                            MOD_Funciones.VerFormato(CFDIModules, uuid, BookId, MOD_Funciones.eCFDModules.ValidaNet, True)
                        Case "FACTURAK"
                            MOD_Funciones.VerFormato(CFDIModules, uuid, BookId, MOD_Funciones.eCFDModules.Facturak, True)
                        Case Else
                    End Select
                Else
                    MessageBox.Show("No se ha configurado el origen de datos, por tal motivo no es posible visualizar el PDF.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If

                ' Returns to the project saved by the last search. An exception before this line
                ' skips it, and Finally then returns the connection to that project.
                ChangeConfig99Connection(ProjectCode)
                ' Clearing the selection means the next action needs a fresh choice of row.
                Me.ComprobantesGridView.ClearSelection()
            End If
        Catch ex As Exception
            MessageBox.Show(String.Format("PDFBarButtonItem_ItemClick: {0}", ex.Message), "Informacion", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            If CType([GLOBAL].CONFIG.ProjectCode, Integer) <> ProjectCode Then ChangeConfig99Connection(ProjectCode)
            bEnableEvents = True
            Me.Cursor = Cursors.Default
            SetProgramMessage(String.Empty)

            ' Closes the local wait form on every exit path, including the early Exit Sub after a
            ' selection error.
            If splash.IsSplashFormVisible Then
                splash.CloseWaitForm
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as the PDF action, except that the XML text comes from GetXml and is shown in a
    ''' modal ComprobanteXmlForm. Here the wait form is shown before the selection is checked, so
    ''' each early exit closes it first.
    ''' </summary>
    Private Sub XmlBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles XmlBarButtonItem.ItemClick
        Dim splash = New DevExpress.XtraSplashScreen.SplashScreenManager(Me, GetType(LORVAVEX.MINETRA.WinForms.WaitForm1), True, False)
        Try
            If (bEnableEvents) Then
                bEnableEvents = False
                Me.Cursor = Cursors.WaitCursor
                splash.ShowWaitForm()
                splash.SetWaitFormCaption("Espere un momento...")
                splash.SetWaitFormDescription("Cargando Xml del comprobante...")
                SetProgramMessage("Cargando Xml...")
                Dim list As List(Of Integer) = New List(Of Integer)()
                For Each selectedRow As Integer In Me.ComprobantesGridView.GetSelectedRows()
                    If Not Me.ComprobantesGridView.IsGroupRow(selectedRow) Then
                        list.Add(selectedRow)
                    End If
                Next

                If list.Count <= 0 Then
                    If splash.IsSplashFormVisible Then
                        splash.CloseWaitForm
                    End If

                    MessageBox.Show("No se ha seleccionado ninguna factura para visualizar.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If

                If list.Count > 1 Then
                    If splash.IsSplashFormVisible Then
                        splash.CloseWaitForm
                    End If

                    MessageBox.Show("Debe seleccionar solo una factura para visualizar", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If

                Dim index = list.Item(0)
                Dim RFC = CStr(Me.ComprobantesGridView.GetRowCellValue(index, If(Me.TipoComprobante = 0, "RFCEmisor", "RFCReceptor")))
                Dim uuid = CStr(Me.ComprobantesGridView.GetRowCellValue(index, "UUID"))
                ' CInt throws on an empty or non-numeric cell; the Catch turns that into a message
                ' box.
                Dim BookId = CInt(Me.ComprobantesGridView.GetRowCellValue(index, "ComprobanteBookId"))
                ChangeConfig99ConnectionByRFC(RFC)
                Dim facturakGeneralConfigBAL = New Facturak.BusinessLayer.CLS_GeneralConfigBAL
                Dim generalConfig = facturakGeneralConfigBAL.LoadGeneralConfiguracion
                Dim CFDIModules = New Dictionary(Of MOD_Funciones.eCFDModules, Integer)
                CFDIModules.Add(MOD_Funciones.eCFDModules.Guardata, generalConfig.IdGuardataProject)
                Dim formatSource = CancelacionConfigInfo.GeneralConfig.DataSource

                If Not String.IsNullOrWhiteSpace(formatSource) Then
                    ' Stays empty for an unrecognized DataSource, so the dialog then opens with no
                    ' XML.
                    Dim xmlCfdi As String = String.Empty

                    Select Case formatSource.ToUpper
                        Case "AUDITANET"
                            xmlCfdi = MOD_Funciones.GetXml(CFDIModules, uuid, BookId, MOD_Funciones.eCFDModules.AuditaNet, True)
                        Case "GUARDATA"
                            xmlCfdi = MOD_Funciones.GetXml(CFDIModules, uuid, BookId, MOD_Funciones.eCFDModules.Guardata, True)
                        Case "VALIDANET"
                            xmlCfdi = MOD_Funciones.GetXml(CFDIModules, uuid, BookId, MOD_Funciones.eCFDModules.ValidaNet, True)
                        Case "FACTURAK"
                            xmlCfdi = MOD_Funciones.GetXml(CFDIModules, uuid, BookId, MOD_Funciones.eCFDModules.Facturak, True)
                        Case Else
                    End Select

                    ' Closed before the modal dialog so the wait form doesn't sit over it.
                    If splash.IsSplashFormVisible Then
                        splash.CloseWaitForm
                    End If

                    Dim xmlForm = New ComprobanteXmlForm(New CLS_ComprobanteInfo With {.CFDXML = xmlCfdi})
                    xmlForm.StartPosition = FormStartPosition.CenterParent
                    xmlForm.ShowDialog()
                Else
                    MessageBox.Show("No se ha configurado el origen de datos, por tal motivo no es posible visualizar el XML.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If

                ' Switches back to the project saved by the last search once the dialog has been
                ' closed.
                ChangeConfig99Connection(ProjectCode)
                Me.ComprobantesGridView.ClearSelection()
            End If
        Catch ex As Exception
            MessageBox.Show(String.Format("XmlBarButtonItem_ItemClick: {0}", ex.Message), "Informacion", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            bEnableEvents = True
            Me.Cursor = Cursors.Default
            SetProgramMessage(String.Empty)

            If splash.IsSplashFormVisible Then
                splash.CloseWaitForm
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Supplies a tooltip for cells of the cancellation status column. The cell value is cast to
    ''' Integer, and codes 2, 3, 4, 5, 7 and 8 map to the same texts as the glossary. Any other code
    ''' gets an empty description.
    ''' </summary>
    Private Sub ConceptoToolTipController_GetActiveObjectInfo(sender As Object, e As DevExpress.Utils.ToolTipControllerGetActiveObjectInfoEventArgs) Handles ConceptoToolTipController.GetActiveObjectInfo
        Try
            If Me.ComprobantesGridView.RowCount = 0 Then
                Exit Sub
            End If

            Dim info As DevExpress.Utils.ToolTipControlInfo = Nothing
            Dim View As GridView = TryCast(ComprobantesGridControl.GetViewAt(e.ControlMousePosition), GridView)
            If View Is Nothing Then
                Exit Sub
            End If

            Dim hi As GridHitInfo = View.CalcHitInfo(e.ControlMousePosition)

            ' The column is matched by its Name, so renaming EstatusCancelacionGridColumn in the
            ' designer silently turns these tooltips off.
            If hi.InRowCell AndAlso hi.Column.Name.Equals("EstatusCancelacionGridColumn") Then
                Dim EstatusCancelacion = CType(View.GetRowCellValue(hi.RowHandle, hi.Column), Integer)
                Dim Description As String = String.Empty
                Dim Estado As GridHitInfo = View.CalcHitInfo(e.ControlMousePosition)

                Select Case EstatusCancelacion
                    Case 2
                        Description = "Significa cuando el CFDI se cancelo sin necesidad de la autorización del receptor, este tendrá el estado de <<Cancelado>> y un estatus de cancelación de <<Cancelado sin aceptación>>."
                    Case 3
                        Description = "Significa que se Acepta la cancelación. Se cancela el CFDI y se genera acuse."
                    Case 4
                        Description = "Significa que se Acepta la cancelación. Se cancela el CFDI y se genera acuse. El usuario hizo clic en el botón aceptar cancelación."
                    Case 5
                        Description = "Si el RECEPTOR no atiende la solicitud: se cancela cambiando el estatus a <<Cancelado Plazo Vencido>> (Aceptación ficta)."
                    Case 7
                        Description = "Significa que el receptor rechaza la cancelación, no se cancela el CFDI y el estatus cambia a <<Solicitud Rechazada>>."
                    Case 8
                        Description = "Significa que el receptor rechaza la cancelación, no se cancela el CFDI y el estatus cambia a <<Solicitud Rechazada>>. El usuario hizo clic sobre el botón rechazar cancelación."
                End Select

                ' The tooltip appears only over the cell body or its trimmed text, not over
                ' headers or indicators.
                If (Estado.HitTest = GridHitTest.TrimmedText Or Estado.HitTest = GridHitTest.RowCell) Then
                    ' The tooltip key joins the hit kind and the row handle. For example, row
                    ' handle 5 gives "RowCell5", so the controller sees each row's cell as a
                    ' separate object and refreshes the text when the mouse moves to another row.
                    Dim cellInfo As Object = String.Concat(Estado.HitTest.ToString, Estado.RowHandle.ToString)
                    info = New DevExpress.Utils.ToolTipControlInfo(cellInfo, Description)
                End If

                If info IsNot Nothing Then e.Info = info
            End If
        Catch ex As Exception
            MessageBox.Show(String.Format("ConceptoToolTipController_GetActiveObjectInfo: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    ''' <summary>
    ''' Shows a fixed glossary of the cancellation statuses in a message box, listed in the same
    ''' order as tooltip codes 2, 3, 4, 5, 7 and 8.
    ''' </summary>
    Private Sub GlosarioBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles GlosarioBarButtonItem.ItemClick
        Try
            Dim msg As String = String.Format("CANCELADOS: {0}", Environment.NewLine)
            msg = String.Format("{0}{1}", msg, Environment.NewLine)
            ' {1}{1} adds a line break and then a blank line, which separates the entries.
            msg = String.Format("{0}- CANCELADO SIN ACEPTACIÓN: Significa cuando el CFDI se cancelo sin necesidad de la autorización del receptor, este tendrá el estado de <<Cancelado>> y un estatus de cancelación de <<Cancelado sin aceptación>>.{1}{1}", msg, Environment.NewLine)
            msg = String.Format("{0}- CANCELADO CON ACEPTACIÓN: Significa que se Acepta la cancelación. Se cancela el CFDI y se genera acuse. {1}{1}", msg, Environment.NewLine)
            msg = String.Format("{0}- ACEPTACIÓN CANCELACIÓN: Significa que se Acepta la cancelación. Se cancela el CFDI y se genera acuse. El usuario hizo clic en el botón aceptar cancelación. {1}{1}", msg, Environment.NewLine)
            msg = String.Format("{0}- PLAZO VENCIDO: Si el RECEPTOR no atiende la solicitud: se cancela cambiando el estatus a <<Cancelado Plazo Vencido>> (Aceptación ficta). {1}{1}", msg, Environment.NewLine)
            msg = String.Format("{0}- SOLICITUD RECHAZADA: Significa que el receptor rechaza la cancelación, no se cancela el CFDI y el estatus cambia a <<Solicitud Rechazada>>. {1}{1}", msg, Environment.NewLine)
            msg = String.Format("{0}- RECHAZO CANCELACIÓN: Significa que el receptor rechaza la cancelación, no se cancela el CFDI y el estatus cambia a <<Solicitud Rechazada>>. El usuario hizo clic sobre el botón rechazar cancelación. {1}", msg, Environment.NewLine)

            MessageBox.Show(msg, "Glosario de términos", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            Throw New Exception(String.Format("GlosarioBarButtonItem_ItemClick: {0}", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Opens the stored acknowledgement of the one focused receipt. OpenFile is tried first with
    ''' the current isAcuseSolicitud. If that fails and a final acknowledgement is recorded, its
    ''' file is opened. With no final acknowledgement recorded, a single-UUID SAT download is
    ''' started, and OnFinishedView opens the file when it completes.
    ''' </summary>
    Private Sub AcuseCancelacionBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles AcuseCancelacionBarButtonItem.ItemClick
        Try
            If bEnableEvents Then
                bEnableEvents = False
                Me.Cursor = Cursors.WaitCursor

                ' SelectedRowsCount includes group rows, and the UUID is then read from the
                ' focused row rather than from the selected one.
                If Me.ComprobantesGridView.SelectedRowsCount = 0 Then
                    MessageBox.Show("Debe seleccionar un registro", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If

                If Me.ComprobantesGridView.SelectedRowsCount > 1 Then
                    MessageBox.Show("Debe seleccionar un solo registro", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If

                ' True makes OpenFile a silent check: a missing acknowledgement returns False
                ' without showing a message.
                If Not OpenFile(CType(Me.ComprobantesGridView.GetRowCellValue(Me.ComprobantesGridView.FocusedRowHandle, "UUID"), String), True) Then
                    Dim FacturasCancelacionBAL As New CLS_FacturasCancelacion_BAL
                    Dim UUID As String = CType(Me.ComprobantesGridView.GetRowCellValue(Me.ComprobantesGridView.FocusedRowHandle, "UUID"), String)
                    Dim FacturasCancelacionInfo As CLS_FacturasCancelacion_Info = FacturasCancelacionBAL.GetCancelacionInfo(UUID)

                    If FacturasCancelacionInfo IsNot Nothing Then
                        If Not String.IsNullOrWhiteSpace(FacturasCancelacionInfo.AcuseCancelacionFinal) Then
                            Dim AcusePath = FacturasCancelacionBAL.GetFile(FacturasCancelacionInfo.Id, "AcuseCancelacionFinal")

                            If Not String.IsNullOrWhiteSpace(AcusePath) AndAlso System.IO.File.Exists(AcusePath) Then
                                System.Diagnostics.Process.Start(AcusePath)
                            End If
                        Else
                            Dim satCancelados As CLS_SATCancelados
                            satCancelados = New CLS_SATCancelados
                            With satCancelados
                                ' Both dates are left at Date.MinValue; the request names the
                                ' single UUID in UUIDS.
                                .InitialDate = Date.MinValue
                                .EndDate = Date.MinValue
                                .UUIDS = New List(Of String) From {UUID}
                                .CurrentProcess = IIf(_TipoComprobante = 0, CLS_SATCancelados.Process.Emitidos, CLS_SATCancelados.Process.Recibidos)
                                ' Unlike SaveAcuse, no folder is given, files are not kept and
                                ' WaitForFinish is False. The result is handled in OnFinishedView.
                                .DownloadPath = String.Empty
                                .IsKeepFiles = False
                                .WaitForFinish = False
                                AddHandler satCancelados.OnProgressChanged, AddressOf OnProgressChanged
                                AddHandler satCancelados.OnFinished, AddressOf OnFinishedView
                                AddHandler satCancelados.OnError, AddressOf OnError
                            End With
                            SetMessageToSplash("Descargando acuses", "Por favor espere...")
                            ' Set before Start so that OnFinishedView has the UUID even if the
                            ' component finishes while Start is still running.
                            AcuseUUID = UUID
                            satCancelados.Start()
                        End If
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
    ''' Exports the stored acknowledgements of every selected receipt to a folder the user picks. It
    ''' then queues, for one SAT download into that folder, each receipt not already settled by a
    ''' final acknowledgement and a "CANCELADO" status. Several rows are allowed here, unlike the
    ''' view actions.
    ''' </summary>
    Private Sub SaveAcuseBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles SaveAcuseBarButtonItem.ItemClick
        Try
            If bEnableEvents Then
                bEnableEvents = False
                Me.Cursor = Cursors.WaitCursor

                ' Only an empty selection is rejected; group rows are skipped inside the loop.
                If Not Me.ComprobantesGridView.SelectedRowsCount > 0 Then
                    MessageBox.Show("Debe seleccionar un registro", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If

                Dim FolderBrowser As New Windows.Forms.FolderBrowserDialog

                If (FolderBrowser.ShowDialog = Windows.Forms.DialogResult.OK) Then
                    Dim satCancelados As CLS_SATCancelados
                    Dim UUIDS As List(Of String) = New List(Of String)
                    Dim FacturasCancelacionBAL As New CLS_FacturasCancelacion_BAL

                    For Each index As Integer In Me.ComprobantesGridView.GetSelectedRows()
                        SetMessageToSplash("Por favor, espere un momento...", "Guardado acuse")

                        If (Me.ComprobantesGridView.IsGroupRow(index)) Then
                            Continue For
                        End If

                        Dim UUID As String = CType(Me.ComprobantesGridView.GetRowCellValue(index, "UUID"), String)
                        Dim FacturasCancelacionInfo As CLS_FacturasCancelacion_Info = FacturasCancelacionBAL.GetCancelacionInfo(UUID)

                        If FacturasCancelacionInfo IsNot Nothing Then
                            If Not String.IsNullOrWhiteSpace(FacturasCancelacionInfo.AcuseCancelacionSolicitud) Then
                                Dim Acuse1Path = FacturasCancelacionBAL.GetFile(FacturasCancelacionInfo.Id, "AcuseCancelacionSolicitud")
                                ' The stored file path and the chosen folder are handed to
                                ' CLS_FileAccess.MoveToDirectory, one call for each
                                ' acknowledgement kind that is on file.
                                PROCNASA.BusinessLayer.CLS_FileAccess.MoveToDirectory(Acuse1Path, FolderBrowser.SelectedPath)
                            End If

                            If Not String.IsNullOrWhiteSpace(FacturasCancelacionInfo.AcuseCancelacionFinal) Then
                                Dim AcusePath = FacturasCancelacionBAL.GetFile(FacturasCancelacionInfo.Id, "AcuseCancelacionFinal")
                                PROCNASA.BusinessLayer.CLS_FileAccess.MoveToDirectory(AcusePath, FolderBrowser.SelectedPath)
                                ' Only a receipt with a final acknowledgement and Estatus exactly
                                ' "CANCELADO" is left out of the download. For example, a receipt
                                ' with a final acknowledgement but Estatus "VIGENTE" is exported
                                ' and also queued again.
                                If FacturasCancelacionInfo.Estatus = "CANCELADO" Then
                                    Continue For
                                End If
                            End If
                        End If
                        UUIDS.Add(UUID)
                    Next

                    ' UUIDS is never Nothing, so the Count test decides: with nothing to download,
                    ' the success message is shown right away.
                    If UUIDS IsNot Nothing AndAlso UUIDS.Count > 0 Then
                        satCancelados = New CLS_SATCancelados
                        With satCancelados
                            .InitialDate = Date.MinValue
                            .EndDate = Date.MinValue
                            .UUIDS = UUIDS
                            .CurrentProcess = IIf(_TipoComprobante = 0, CLS_SATCancelados.Process.Emitidos, CLS_SATCancelados.Process.Recibidos)
                            ' Downloads go straight into the chosen folder, with files kept and
                            ' the component told to wait. OnFinished reports the end.
                            .DownloadPath = FolderBrowser.SelectedPath
                            .IsKeepFiles = True
                            .WaitForFinish = True
                            AddHandler satCancelados.OnProgressChanged, AddressOf OnProgressChanged
                            AddHandler satCancelados.OnFinished, AddressOf OnFinished
                            AddHandler satCancelados.OnError, AddressOf OnError
                        End With
                        SetMessageToSplash("Descargando acuses", "Por favor espere...")
                        satCancelados.Start()
                    Else
                        MessageBox.Show("Finalizado Correctamente", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                End If
            End If
        Catch ex As Exception
            MessageBox.Show(String.Format("ShowAcuses:{0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            ' CloseSplash disposes the shared wait form on every exit path; SetMessageToSplash
            ' builds a new one the next time it is needed.
            CloseSplash()
            bEnableEvents = True
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Sets the request-acknowledgement choice before ShowAcuses, which reads it through OpenFile.
    ''' </summary>
    Private Sub AcuseSolicitudBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles AcuseSolicitudBarButtonItem.ItemClick
        Try
            isAcuseSolicitud = True
            ShowAcuses()
        Catch ex As Exception
            MessageBox.Show(String.Format("AcuseSolicitudBarButtonItem_ItemClick:{0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the final-acknowledgement choice before ShowAcuses.
    ''' </summary>
    Private Sub AcuseFinalBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles AcuseFinalBarButtonItem.ItemClick
        Try
            isAcuseSolicitud = False
            ShowAcuses()
        Catch ex As Exception
            MessageBox.Show(String.Format("AcuseFinalBarButtonItem_ItemClick:{0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up the cancellation record for the UUID on the current connection and picks the
    ''' acknowledgement field named by isAcuseSolicitud. It resolves that field to a file path by
    ''' record Id and launches the file with its associated program. It returns True only when the
    ''' file exists and was started; an unknown UUID returns False without a message.
    ''' </summary>
    Private Function OpenFile(UUID As String, valid As Boolean) As Boolean
        Try
            Dim FacturasCancelacionBAL As New CLS_FacturasCancelacion_BAL
            Dim FacturasCancelacionInfo As CLS_FacturasCancelacion_Info = FacturasCancelacionBAL.GetCancelacionInfo(UUID)

            If FacturasCancelacionInfo IsNot Nothing Then
                ' The field name doubles as the key that GetFile uses, so it must match the stored
                ' column names exactly.
                Dim Acuse As String = IIf(isAcuseSolicitud, "AcuseCancelacionSolicitud", "AcuseCancelacionFinal")

                If isAcuseSolicitud AndAlso String.IsNullOrWhiteSpace(FacturasCancelacionInfo.AcuseCancelacionSolicitud) Then
                    ' valid True is the silent check used before a download; valid False, used
                    ' after a download, tells the user the acknowledgement wasn't found.
                    If Not valid Then
                        MessageBox.Show("El acuse de cancelación por solicitud no fue encontrado en el portal del SAT", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                    Return False
                ElseIf Not isAcuseSolicitud AndAlso String.IsNullOrWhiteSpace(FacturasCancelacionInfo.AcuseCancelacionFinal) Then
                    If Not valid Then
                        MessageBox.Show("El acuse de cancelación final no fue encontrado en el portal del SAT", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                    Return False
                End If

                Dim AcusePath = FacturasCancelacionBAL.GetFile(FacturasCancelacionInfo.Id, Acuse)

                ' A recorded acknowledgement whose file is missing on disk also returns False,
                ' with no message in either mode.
                If Not String.IsNullOrWhiteSpace(AcusePath) AndAlso System.IO.File.Exists(AcusePath) Then
                    System.Diagnostics.Process.Start(AcusePath)
                    Return True
                End If
            End If

            Return False
        Catch ex As Exception
            Throw New Exception(String.Format("OpenFile: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Passes each progress step of the download component to the shared wait form.
    ''' </summary>
    Private Sub OnProgressChanged(sender As Object, e As CLS_WebBrowser.ProgressEventArgs)
        SetMessageToSplash(e.Caption, e.Description)
    End Sub

    ''' <summary>
    ''' Attached to every CLS_SATCancelados this form starts, so the cast of sender below relies on
    ''' that.
    ''' </summary>
    Private Sub OnError(sender As Object, e As EventArgs)
        CloseSplash()
        ' The splash is closed first so it doesn't stay on screen. The component's ErrorMessage is
        ' then shown to the user.
        MessageBox.Show(String.Format("OnError: {0}", CType(sender, CLS_SATCancelados).ErrorMessage), "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' End handler for the bulk download started by SaveAcuse: it closes the wait form and
    ''' confirms.
    ''' </summary>
    Private Sub OnFinished(sender As Object, e As EventArgs)
        Try
            CloseSplash()
            MessageBox.Show("Finalizado Correctamente", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(String.Format("OnFinished: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    ''' <summary>
    ''' End handler for the single-receipt download started by ShowAcuses and
    ''' AcuseCancelacionBarButtonItem. OpenFile runs with valid False so that a missing
    ''' acknowledgement is reported. The success message is shown either way.
    ''' </summary>
    Private Sub OnFinishedView(sender As Object, e As EventArgs)
        Try
            CloseSplash()
            ' This opens the UUID captured when the download started, not the row that has
            ' focus when it finishes.
            OpenFile(AcuseUUID, False)

            MessageBox.Show("Finalizado Correctamente", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(String.Format("OnFinished: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    ''' <summary>
    ''' Creates the shared wait form the first time it is needed, shows it if hidden, and updates
    ''' its texts. Repeated calls only change the caption and description.
    ''' </summary>
    Private Sub SetMessageToSplash(Caption As String, Description As String)
        If splash Is Nothing Then
            splash = New SplashScreenManager(Me, GetType(LORVAVEX.MINETRA.WinForms.WaitForm1), False, False)
        End If
        If Not splash.IsSplashFormVisible Then
            splash.ShowWaitForm()
        End If
        splash.SetWaitFormCaption(Caption)
        splash.SetWaitFormDescription(Description)
    End Sub

    ''' <summary>
    ''' Closing alone would leave the manager in place; disposing it and setting the field to
    ''' Nothing makes the next SetMessageToSplash start with a new one.
    ''' </summary>
    Private Sub CloseSplash()
        If splash IsNot Nothing Then
            If splash.IsSplashFormVisible Then
                splash.CloseWaitForm()
            End If
            splash.Dispose()
            splash = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Same steps as AcuseCancelacionBarButtonItem, called by the request and final acknowledgement
    ''' buttons after they set isAcuseSolicitud. The first OpenFile honors that choice. When nothing
    ''' opens, the fallback looks only at the final acknowledgement, and opens it or downloads it.
    ''' </summary>
    Private Sub ShowAcuses()
        Try
            If bEnableEvents Then
                bEnableEvents = False
                Me.Cursor = Cursors.WaitCursor

                If Me.ComprobantesGridView.SelectedRowsCount = 0 Then
                    MessageBox.Show("Debe seleccionar un registro", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If

                If Me.ComprobantesGridView.SelectedRowsCount > 1 Then
                    MessageBox.Show("Debe seleccionar un solo registro", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If

                ' The UUID is taken from the focused row; SelectedRowsCount above counts group
                ' rows as well.
                If Not OpenFile(CType(Me.ComprobantesGridView.GetRowCellValue(Me.ComprobantesGridView.FocusedRowHandle, "UUID"), String), True) Then
                    Dim FacturasCancelacionBAL As New CLS_FacturasCancelacion_BAL
                    Dim UUID As String = CType(Me.ComprobantesGridView.GetRowCellValue(Me.ComprobantesGridView.FocusedRowHandle, "UUID"), String)
                    Dim FacturasCancelacionInfo As CLS_FacturasCancelacion_Info = FacturasCancelacionBAL.GetCancelacionInfo(UUID)

                    If FacturasCancelacionInfo IsNot Nothing Then
                        If Not String.IsNullOrWhiteSpace(FacturasCancelacionInfo.AcuseCancelacionFinal) Then
                            Dim AcusePath = FacturasCancelacionBAL.GetFile(FacturasCancelacionInfo.Id, "AcuseCancelacionFinal")

                            If Not String.IsNullOrWhiteSpace(AcusePath) AndAlso System.IO.File.Exists(AcusePath) Then
                                System.Diagnostics.Process.Start(AcusePath)
                            End If
                        Else
                            Dim satCancelados As CLS_SATCancelados
                            satCancelados = New CLS_SATCancelados
                            With satCancelados
                                .InitialDate = Date.MinValue
                                .EndDate = Date.MinValue
                                .UUIDS = New List(Of String) From {UUID}
                                .CurrentProcess = IIf(_TipoComprobante = 0, CLS_SATCancelados.Process.Emitidos, CLS_SATCancelados.Process.Recibidos)
                                .DownloadPath = String.Empty
                                .IsKeepFiles = False
                                .WaitForFinish = False
                                AddHandler satCancelados.OnProgressChanged, AddressOf OnProgressChanged
                                AddHandler satCancelados.OnFinished, AddressOf OnFinishedView
                                AddHandler satCancelados.OnError, AddressOf OnError
                            End With
                            SetMessageToSplash("Descargando acuses", "Por favor espere...")
                            ' Recorded before Start so that OnFinishedView opens this receipt's
                            ' file after the download.
                            AcuseUUID = UUID
                            satCancelados.Start()
                        End If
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


#Region "Validar En SAT"
    ''' <summary>
    ''' Requires exactly one non-group row and passes its handle to VerifySAT. Unlike the other
    ''' actions, it leaves the cursor unchanged.
    ''' </summary>
    Private Sub ValidarEnSATBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles ValidarEnSATBarButtonItem.ItemClick
        Try
            If (bEnableEvents) Then
                bEnableEvents = False
                Dim list As List(Of Integer) = New List(Of Integer)()
                For Each selectedRow As Integer In Me.ComprobantesGridView.GetSelectedRows()
                    If Not Me.ComprobantesGridView.IsGroupRow(selectedRow) Then
                        list.Add(selectedRow)
                    End If
                Next

                If list.Count <= 0 Then
                    ' The shared splash may never have been created, so it is checked for Nothing
                    ' before use.
                    If splash IsNot Nothing AndAlso splash.IsSplashFormVisible Then
                        splash.CloseWaitForm
                    End If

                    MessageBox.Show("No se ha seleccionado ningún comprobante.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If

                If list.Count > 1 Then
                    If splash IsNot Nothing AndAlso splash.IsSplashFormVisible Then
                        splash.CloseWaitForm
                    End If

                    MessageBox.Show("Debe seleccionar solo un comprobante.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If
                Dim index = list.Item(0)
                VerifySAT(index)
            End If
        Catch ex As Exception
            MessageBox.Show(String.Format("ValidarEnSATBarButtonItem_ItemClick: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            bEnableEvents = True
        End Try
    End Sub

    ''' <summary>
    ''' Re-checks one grid row against SAT. It switches to the row's project by RFC and reloads the
    ''' stored record by UUID. After querying the status, it maps the answer to "VIGENTE",
    ''' "NO_ENCONTRADO" or "CANCELADO", saves it with the cancellation status enum, and shows the
    ''' full SAT answer. Finally switches the connection back to ProjectCode.
    ''' </summary>
    Public Sub VerifySAT(index As Integer)
        Try
            Dim RFC = CStr(Me.ComprobantesGridView.GetRowCellValue(index, If(Me.TipoComprobante = 0, "RFCEmisor", "RFCReceptor")))
            ChangeConfig99ConnectionByRFC(RFC)
            Dim FacturasCancelacionBAL As New CLS_FacturasCancelacion_BAL
            Dim Info As CLS_FacturasCancelacion_Info = FacturasCancelacionBAL.GetCancelacionInfo(CType(Me.ComprobantesGridView.GetRowCellValue(index, "UUID".ToUpper), String))

            ' The stored record, not the grid cells, supplies the four values SAT needs, so a row
            ' that isn't saved in this project stops here.
            If (Info Is Nothing) Then
                MessageBox.Show("Ocurrió un conflicto al buscar el comprobante, verifique que el comprobante se encuentre guardado en el sistema.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            If String.IsNullOrWhiteSpace(Info.RFCEmisor) OrElse
                String.IsNullOrWhiteSpace(Info.RFCReceptor) OrElse
                String.IsNullOrWhiteSpace(Info.Total) OrElse
                String.IsNullOrWhiteSpace(Info.UUID) Then
                MessageBox.Show("Es necesario que el comprobante tenga los siguientes datos: RFCEmisor, RFCReceptor, Total, UUID. Verifique e intente nuevamente.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            ' Using disposes this wait form even when an exception leaves the block; it is
            ' parented to the host form rather than to this one.
            Using SplashScreen = New SplashScreenManager(Me.ParentForm, GetType(WaitForm1), False, False)
                SplashScreen.ShowWaitForm()
                SplashScreen.SetWaitFormCaption("Espere un momento...")
                SplashScreen.SetWaitFormDescription("Consultando estatus de comprobante")

                Dim Status As CLS_CfdiStatusInfo = CLS_ComprobanteBAL.GetCfdiStatus(Info.RFCEmisor, Info.RFCReceptor, Info.Total, Info.UUID)

                ' A Nothing answer is treated as "NO_ENCONTRADO", so the record is still updated
                ' and the dialog still shows.
                If Status Is Nothing Then
                    Status = New CLS_CfdiStatusInfo With {
                        .Estado = "NO_ENCONTRADO"
                    }
                End If

                ' Nothing or whitespace becomes String.Empty before the enum mapping, so
                ' GetEnumEstatusCancelacion always receives a string.
                If String.IsNullOrWhiteSpace(Status.EstatusCancelacion) Then
                    Status.EstatusCancelacion = String.Empty
                End If

                Info.EstatusCancelacion = CLS_CancelacionCFDI.GetEnumEstatusCancelacion(Status.EstatusCancelacion)

                Dim IsCancelado = Status.Estado.Trim.ToUpper = "CANCELADO"
                ' "VIGENTE" is the default, and the checks below may override it.
                Info.Estatus = "VIGENTE"

                ' For example, "No Encontrado" is trimmed, uppercased and has its space replaced,
                ' giving "NO_ENCONTRADO" before RemoveSpecialCharacters is applied.
                If PROCNASA.Funciones.RemoveSpecialCharacters(Status.Estado.Trim.ToUpper.Replace(" ", "_")) = "NO_ENCONTRADO" Then
                    Info.Estatus = "NO_ENCONTRADO"
                End If

                ' Checked last, so a cancelled answer overrides both earlier values.
                ' FechaCancelacion records the local time of this check, not a date taken from
                ' SAT.
                If IsCancelado Then
                    Info.FechaCancelacion = Now
                    Info.MotivoCancelacion = Status.EstatusCancelacion
                    Info.Estatus = "CANCELADO"

                    ' For example, a motive "X" becomes "X. No se respondió antes de 72hrs", and
                    ' an empty motive becomes just the note.
                    If Info.EstatusCancelacion = CLS_FacturasCancelacion_Info.eEstatusCancelacion.NoRespuestaDeSolicitud Then
                        If Not String.IsNullOrWhiteSpace(Info.MotivoCancelacion) Then
                            Info.MotivoCancelacion &= ". "
                        End If
                        Info.MotivoCancelacion &= "No se respondió antes de 72hrs"
                    End If
                End If

                ' Saved through the BAL created after the project switch, so the update reaches
                ' the row's own project.
                FacturasCancelacionBAL.UpdateEstatusCancelacion(Info)

                ' Closed before the message box so the wait form doesn't hide it.
                SplashScreen.CloseWaitForm()

                If Status Is Nothing Then
                    MessageBox.Show("No fue posible obtener un estatus.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                Else
                    With Status
                        MessageBox.Show(String.Format("RfcEmisor: {1}{0}RfcReceptor: {2}{0}Total: {3}{0}UUID: {4}{0}CodigoEstatus: {5}{0}Estado: {6}{0}EsCancelable: {7}{0}EstatusCancelacion: {8}",
                                                      vbCrLf, .RfcEmisor, .RfcReceptor, .Total, .UUID, .CodigoEstatus, .Estado, .EsCancelable, .EstatusCancelacion),
                                        "Estatus CFDI", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End With
                End If
            End Using
        Catch ex As Exception
            MessageBox.Show(String.Format("VerifySAT: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            ' Switches back when ChangeConfig99ConnectionByRFC, or an error after it, left
            ' [GLOBAL].CONFIG on another project.
            If CType([GLOBAL].CONFIG.ProjectCode, Integer) <> ProjectCode Then ChangeConfig99Connection(ProjectCode)
        End Try
    End Sub


#End Region

End Class
