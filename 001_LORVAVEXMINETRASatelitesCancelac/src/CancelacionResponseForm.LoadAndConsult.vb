' Lists invoices that are waiting for a cancellation response, grouped by RFC, and lets the user
' query the SAT for their status or open one invoice's format. Load reads the XML configuration
' and shows the latest verification time across every configured project. In supplier mode it also
' auto-completes voucher data, then fills the grid with LoadPendientes and records the loaded
' UUIDs per RFC. The consult handler collects the selected UUIDs, asks for confirmation unless
' automatic, queries project by project, merges the consulted UUIDs and reloads the grid.
' ChangeConfig99Connection is called before every per-project data call, and bEnableEvents is
' cleared while a handler runs and restored in its Finally block.
Imports LORVAVEX.PROCNASA.BackgroundTask
Imports LORVAVEX.MINETRA.Satelites.CancelaNET.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer
Imports LORVAVEX.PROCNASA.Controls
Imports eDocNET = LORVAVEX.MINETRA.Satelites.Facturak
Imports LORVAVEX.MINETRA.Satelites.eFacturaNET.EntityObjects.V3._3

Partial Public Class CancelacionResponseForm
    Inherits LORVAVEX.MINETRA.WinForms.eBookGeneralRibbonForm

#Region "Declarations"
    ''' <summary>
    ''' Tracks the loaded RFCs and UUIDs
    ''' </summary>
    Private LoadedUUIDsDictionary As New Dictionary(Of String, List(Of String))
    ''' <summary>
    ''' User-supplied strign identifier (per project in a multi-project system) to use with the settings file
    ''' </summary>
    Dim ProjectId As String = PROCNASA.[GLOBAL].CONFIG.ProjectCode
    Private CancelacionConfigInfo As CLS_CancelacionConfig_Info    'InformacionDelProyecto
    Private m_CertificateBAL As eDocNET.CLS_CertificadoBAL
    Private gGeneralConfig As LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.Facturak.CLS_GeneralConfigInfo
    Private m_GeneralConfigBAL As eDocNET.BusinessLayer.CLS_GeneralConfigBAL
    Private m_CancelacionBAL As eDocNET.BusinessLayer.CLS_FacturasCancelacion_BAL
    Private m_ComprobanteBAL As eDocNET.BusinessLayer.CLS_ComprobanteBAL
    Dim m_SerieBAL As New eDocNET.BusinessLayer.CLS_SerieBAL

    ''' <summary>
    ''' When True, no message boxes or confirmation prompts are shown: messages go to Logs. Load
    ''' selects all rows and clicks the consult button, and the consult handler closes the form when
    ''' it finishes.
    ''' </summary>
    Public Property IsAutomatic As Boolean = False

#End Region


#Region "Varibles Callback"
    ''' <summary>
    ''' Created in Load, where its GralCallBack event is wired to callback_GralCallBack.
    ''' </summary>
    Private Callback As PROCNASA.BackgroundTask.CLS_BackgroundCallBack
    ''' <summary>
    ''' Control para Mostrar la Carga de Datos
    ''' </summary>
    ''' <remarks></remarks>
    Private LoadingSplash As PROCNASA.Controls.CTRL_LoadingSplash

#End Region

    ''' <summary>
    ''' Builds the business-layer objects and loads the general configuration once, at construction
    ''' time, into gGeneralConfig.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        InitializeComponent()

        ' None of these fields has an initializer, so each Nothing check creates its object here.
        If m_CertificateBAL Is Nothing Then
            m_CertificateBAL = New eDocNET.CLS_CertificadoBAL
        End If

        If m_GeneralConfigBAL Is Nothing Then
            m_GeneralConfigBAL = New eDocNET.BusinessLayer.CLS_GeneralConfigBAL
        End If
        gGeneralConfig = m_GeneralConfigBAL.LoadGeneralConfiguracion

        If m_CancelacionBAL Is Nothing Then
            m_CancelacionBAL = New eDocNET.BusinessLayer.CLS_FacturasCancelacion_BAL()
        End If
        If m_ComprobanteBAL Is Nothing Then
            m_ComprobanteBAL = New eDocNET.BusinessLayer.CLS_ComprobanteBAL()
        End If

        ' Column field names are upper-cased and trimmed so that lookups such as "UUID".ToUpper()
        ' in the handlers match them. Summary items and the preview field are renamed the same way
        ' so they keep pointing at the renamed columns.
        For Each col As DevExpress.XtraGrid.Columns.GridColumn In FacturasGridView.Columns
            col.FieldName = col.FieldName.ToUpper.Trim
            For Each colsum As DevExpress.XtraGrid.GridColumnSummaryItem In col.Summary
                colsum.FieldName = colsum.FieldName.ToUpper.Trim
            Next
        Next
        FacturasGridView.PreviewFieldName = FacturasGridView.PreviewFieldName.ToUpper()
    End Sub

#Region "Form Events"
    ''' <summary>
    ''' Runs only while bEnableEvents is True and clears it for the duration, so nested events
    ''' raised during loading are ignored.
    ''' </summary>
    Private Sub xCNC100011_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If bEnableEvents Then
            bEnableEvents = False
            Me.Cursor = Cursors.WaitCursor
            Try
                FormNameBarStaticItem.Caption = Me.Name
                ' The splash and background callback are created before configuration is read, so
                ' they exist even if a later step throws.
                LoadingSplash = New CTRL_LoadingSplash(Me, CTRL_LoadingSplash.eLoadingType.General_Cancel_Cancel, DevExpress.Utils.HorzAlignment.Center)
                Callback = New CLS_BackgroundCallBack
                AddHandler Callback.GralCallBack, AddressOf callback_GralCallBack
                LoadXMLConfig()

                If CancelacionConfigInfo IsNot Nothing Then
                    If CancelacionConfigInfo.ProjectsConfig IsNot Nothing Then
                        ' With one project the title gets its RFC in brackets, with several it
                        ' gets [MULTIEMPRESA], and with none it gets no suffix.
                        If CancelacionConfigInfo.ProjectsConfig.Count = 1 Then
                            Me.Text = Me.Text & String.Format("[{0}]", CancelacionConfigInfo.ProjectsConfig(0).RFC)
                        ElseIf CancelacionConfigInfo.ProjectsConfig.Count > 1 Then
                            Me.Text = Me.Text & "[MULTIEMPRESA]"
                        End If
                    End If
                End If

                ' TipoPendiente picks the mode. Client reception groups by issuer RFC. Supplier
                ' sender groups by receiver RFC and hides the acknowledgement-XML button. Any
                ' other value leaves the caption and grouping unchanged.
                Select Case TipoPendiente
                    Case Facturak.EntityObjects.CLS_FacturasCancelacion_Info.eTipoCancelacion.Facturak_CRONCancelaciones_ToClientes_Reception
                        FacturasGridView.ViewCaption = "Cancelaciones pendientes por respuesta de lo clientes"
                        RFCEmisorGridColumn.GroupIndex = 0
                        RFCEmisorGridColumn.Group()
                    Case Facturak.EntityObjects.CLS_FacturasCancelacion_Info.eTipoCancelacion.Facturak_CRONCancelaciones_fromProveedores_Sender
                        FacturasGridView.ViewCaption = "Cancelaciones pendientes por responder a los proveedores"
                        RFCReceptorGridColumn.GroupIndex = 0
                        RFCReceptorGridColumn.Group()
                        VerAcuseXmlBarButtonItem.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
                End Select

                ' Seeded with the smallest date so any stored verification time replaces it. The
                ' strings are parsed with CType using the current culture, and the Date assigned
                ' back is stored as its string form. If one project last verified earlier than
                ' another, the later project's time is what the label shows.
                Dim vLastVerify As String = "1/01/01 00:00 AM"
                For Each proyecto As CancelacionConfigProjectsConfig In CancelacionConfigInfo.ProjectsConfig
                    ' Switches the active connection so that GetLastVerify reads this project's
                    ' data.
                    ChangeConfig99Connection(proyecto.ProjectId)
                    Dim vLast As String = GetLastVerify()
                    If Not (IsNothing(vLast)) Then
                        If CType(vLastVerify, Date) < CType(vLast, Date) Then
                            vLastVerify = CType(vLast, Date)
                        End If
                    End If
                Next proyecto

                LabelControlConsulta.Text = "Última consulta: " & vLastVerify


                ' The response ribbon group is hidden in client-reception mode and shown in every
                ' other mode.
                RespuestaRibbonPageGroup.Visible = (TipoPendiente <> Facturak.EntityObjects.CLS_FacturasCancelacion_Info.eTipoCancelacion.Facturak_CRONCancelaciones_ToClientes_Reception)

                For Each proyecto As CancelacionConfigProjectsConfig In CancelacionConfigInfo.ProjectsConfig
                    ChangeConfig99Connection(proyecto.ProjectId)

                    ' Only the supplier-sender mode auto-completes before loading. With no
                    ' DataSource in the general config it uses the CancelacionCFDI object;
                    ' otherwise it uses this form's overload, which takes that data source.
                    If TipoPendiente = Facturak.EntityObjects.CLS_FacturasCancelacion_Info.eTipoCancelacion.Facturak_CRONCancelaciones_fromProveedores_Sender Then
                        'Verificar si hay Facturas que CANCELARON y actualizar las fechas de cancelación
                        Dim CancelacionCFDI As New CLS_CancelacionCFDI()
                        ' Prepares the new object for the project whose connection was just
                        ' selected.
                        InstanceCancelacionCFDI(CancelacionCFDI)

                        If String.IsNullOrEmpty(CancelacionConfigInfo.GeneralConfig.DataSource) Then
                            CancelacionCFDI.AutoCompletarInformacionComprobantes()
                        Else
                            Me.AutoCompletarInformacionComprobantes(CancelacionConfigInfo.GeneralConfig.DataSource)
                        End If
                    End If
                Next proyecto

                ' Load always passes True here, while the consult handler passes True only in
                ' supplier-sender mode.
                FacturasGridControl.DataSource = LoadPendientes(True)

                If FacturasGridControl.DataSource IsNot Nothing Then
                    Dim dt As DataTable = TryCast(FacturasGridControl.DataSource, DataTable)
                    If dt IsNot Nothing Then
                        For Each dr As DataRow In dt.Rows
                            ' The RFC used as the dictionary key depends on the mode: the issuer
                            ' column for client reception and the receiver column otherwise.
                            Dim _col_clientRFC As String = dr.Item(If(TipoPendiente = Facturak.EntityObjects.CLS_FacturasCancelacion_Info.eTipoCancelacion.Facturak_CRONCancelaciones_ToClientes_Reception, "RFCEmisor".ToUpper(), "RFCReceptor".ToUpper())).ToString()

                            Dim UUID_NAME As String = dr.Item("UUID".ToUpper()).ToString()

                            ' Rows whose UUID is DBNull or whitespace are not recorded.
                            If Not IsDBNull(dr.Item("UUID".ToUpper())) AndAlso Not String.IsNullOrWhiteSpace(dr.Item("UUID".ToUpper())) Then
                                If LoadedUUIDsDictionary.ContainsKey(_col_clientRFC) Then
                                    LoadedUUIDsDictionary.Item(_col_clientRFC).Add(UUID_NAME)
                                Else
                                    LoadedUUIDsDictionary.Add(_col_clientRFC, New List(Of String)({UUID_NAME}))
                                End If
                            End If
                        Next
                    End If
                End If


                ' The stored layout is keyed by form name and the numeric mode. Any failure is
                ' swallowed so a missing or unreadable layout does not abort loading.
                Try
                    Dim _glayout As New LORVAVEX.MINETRA.WinForms.Common.Classes.CLS_xtraGridControl
                    _glayout.RestoreDevexpressLayout(Me.Name, CInt(TipoPendiente), FacturasGridView)
                Catch ex As Exception

                End Try

                ' Ungrouping first means every row that SelectAll selects is a data row rather
                ' than a group header, so the consult handler picks them all up. bEnableEvents
                ' must be True before PerformClick, because the handler ignores clicks while it is
                ' False.
                If IsAutomatic Then
                    FacturasGridView.ClearGrouping()
                    FacturasGridView.SelectAll()
                    bEnableEvents = True
                    ConsultarPendientesBarButtonItem.PerformClick()
                End If

            Catch ex As Exception
                ' Load errors are shown in a message box even in automatic mode.
                MessageBox.Show(String.Format("xCNC100011_Load: {0}", ex.Message),
                        "Información",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Exclamation)
            Finally
                Me.Cursor = Cursors.Default
                bEnableEvents = True
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Queries the SAT for the pending cancellations. In client-reception mode only the selected
    ''' rows are queried, grouped per issuer RFC. In supplier-sender mode each project's own pending
    ''' query is run and the selection is not used.
    ''' </summary>
    Private Sub ConsultarPendientesBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles ConsultarPendientesBarButtonItem.ItemClick
        If bEnableEvents Then
            bEnableEvents = False
            Me.Cursor = Cursors.WaitCursor
            ' A new wait-form manager is created per click. It is shown only after confirmation,
            ' and every exit path closes it if it is visible.
            Dim SplashScreenManager As New DevExpress.XtraSplashScreen.SplashScreenManager(Me, GetType(LORVAVEX.MINETRA.WinForms.WaitForm1), True, False)
            Try
                ' Maps issuer RFC to the UUIDs of the selected rows. It is filled only in
                ' client-reception mode and decides which projects are queried.
                Dim RFCClientClaves As New Dictionary(Of String, List(Of String))

                If TipoPendiente = Facturak.EntityObjects.CLS_FacturasCancelacion_Info.eTipoCancelacion.Facturak_CRONCancelaciones_ToClientes_Reception Then
                    Dim dt As DataTable = TryCast(FacturasGridControl.DataSource, DataTable)
                    ' An empty or unbound grid logs or shows a notice and exits. Finally still
                    ' runs, restoring state and closing the form in automatic mode.
                    If dt Is Nothing OrElse dt.Rows.Count <= 0 Then

                        If SplashScreenManager.IsSplashFormVisible Then
                            SplashScreenManager.CloseWaitForm()
                        End If

                        If IsAutomatic Then
                            Logs("MonitorDeCancelacionesPendientes", "No hay cancelaciones pendientes.")
                        Else
                            MessageBox.Show("No hay cancelaciones pendientes.",
                                   "Información",
                                   MessageBoxButtons.OK,
                                   MessageBoxIcon.Information)
                        End If

                        Exit Sub
                    End If

                    Dim FacturasToCheckCancelacion As New List(Of Integer)
                    Dim selectedRows() As Integer = FacturasGridView.GetSelectedRows

                    ' Group header rows are skipped so only invoice rows are checked.
                    For Each selectedRow As Integer In selectedRows
                        If Not FacturasGridView.IsGroupRow(selectedRow) Then
                            FacturasToCheckCancelacion.Add(selectedRow)
                        End If
                    Next

                    If Not FacturasToCheckCancelacion.Count > 0 Then

                        If SplashScreenManager.IsSplashFormVisible Then
                            SplashScreenManager.CloseWaitForm()
                        End If

                        If IsAutomatic Then
                            Logs("MonitorDeCancelacionesPendientes", "No ha seleccionado ninguna factura.")
                        Else
                            MessageBox.Show("No ha seleccionado ninguna factura.",
                                   "Información",
                                   MessageBoxButtons.OK,
                                   MessageBoxIcon.Information)
                        End If

                        Exit Sub
                    End If

                    For Each FacturaRow In FacturasToCheckCancelacion
                        Dim _col_EstatusCancelacion As eDocNET.CLS_ComprobanteInfo.eEstatusCancelacion = CInt(FacturasGridView.GetRowCellValue(FacturaRow, "EstatusCancelacion".ToUpper()))
                        Dim _col_folioSerie As String = CStr(FacturasGridView.GetRowCellValue(FacturaRow, "FolioSerie".ToUpper()))
                        Dim _col_folioNumber As String = CStr(FacturasGridView.GetRowCellValue(FacturaRow, "FolioNumber".ToUpper()))
                        Dim _col_clientID As String = CStr(FacturasGridView.GetRowCellValue(FacturaRow, "RFCEmisor".ToUpper()))

                        ' A single selected row not in the "in process of cancellation" status
                        ' aborts the whole query. The rows already collected are discarded and
                        ' nothing is sent.
                        If _col_EstatusCancelacion <> eDocNET.CLS_ComprobanteInfo.eEstatusCancelacion.En_Proceso_de_Cancelación Then

                            If IsAutomatic Then
                                Logs("MonitorDeCancelacionesPendientes", String.Format("El comprobante [Serie: {0}] [Folio: {1}] ya se encuentra cancelado o no se encuentra en proceso de cancelación.", _col_folioSerie, _col_folioNumber))
                            Else
                                MessageBox.Show(String.Format("El comprobante [Serie: {0}] [Folio: {1}] ya se encuentra cancelado o no se encuentra en proceso de cancelación.", _col_folioSerie, _col_folioNumber),
                                      "Información",
                                      MessageBoxButtons.OK,
                                      MessageBoxIcon.Information)
                            End If

                            Exit Sub
                        End If

                        Dim _col_uuid As String = (FacturasGridView.GetRowCellValue(FacturaRow, "UUID".ToUpper())).ToString

                        ' For example, three selected rows, two with issuer RFC A and one with B,
                        ' give {A: [u1, u2], B: [u3]}.
                        If RFCClientClaves.ContainsKey(_col_clientID) Then
                            RFCClientClaves(_col_clientID).Add(_col_uuid)
                        Else
                            RFCClientClaves.Add(_col_clientID, New List(Of String)({_col_uuid}))
                        End If
                    Next
                End If

                ' Defaults to Yes so automatic runs skip the prompt. The prompt warns that the
                ' query may consume folios.
                Dim result As DialogResult = DialogResult.Yes
                If Not IsAutomatic Then
                    result = MessageBox.Show(String.Format("¿Consultar las cancelaciones pendientes en el SAT?{0}Advertencia!, este proceso puede consumir Folios.", vbNewLine),
                    "Consulta SAT",
                    MessageBoxButtons.YesNo,
                    MessageBoxIcon.Question)
                End If



                If result = DialogResult.Yes Then
                    SplashScreenManager.ShowWaitForm()
                    SplashScreenManager.SetWaitFormCaption("Espere un momento...")
                    SplashScreenManager.SetWaitFormDescription("Consultando en el SAT.")
                    Me.SetProgramMessage("Consultando...")

                    ' One list is shared by every project's query call; its contents are not read
                    ' afterwards in this handler.
                    Dim UUIDs As New List(Of String)

                    For Each proyecto As CancelacionConfigProjectsConfig In CancelacionConfigInfo.ProjectsConfig
                        ChangeConfig99Connection(proyecto.ProjectId)

                        Dim CancelacionCFDI As New CLS_CancelacionCFDI()
                        InstanceCancelacionCFDI(CancelacionCFDI)
                        Dim ConsultedUUIDs As List(Of String) = Nothing

                        Select Case TipoPendiente
                            Case Facturak.EntityObjects.CLS_FacturasCancelacion_Info.eTipoCancelacion.Facturak_CRONCancelaciones_ToClientes_Reception
                                ' A project is queried only if some selected row carries its RFC.
                                ' The results are then read from this form's LastConsultedUUIDs.
                                If RFCClientClaves.ContainsKey(proyecto.RFC) Then
                                    ConsultarRespuestasPendientesDeClientes(0,
                                                                            UUIDs,
                                                                            RFCClientClaves.Item(proyecto.RFC),
                                                                            True)
                                    ConsultedUUIDs = LastConsultedUUIDs
                                End If
                            Case Facturak.EntityObjects.CLS_FacturasCancelacion_Info.eTipoCancelacion.Facturak_CRONCancelaciones_fromProveedores_Sender
                                ' The supplier-side query runs on the per-project CFDI object and
                                ' reads its LastConsultedUUIDs. It then auto-completes voucher
                                ' data, so cancellations found during the query are reflected
                                ' before the reload.
                                CancelacionCFDI.ConsultarRespuestasPendientesAProveedores(UUIDs, True)
                                ConsultedUUIDs = CancelacionCFDI.LastConsultedUUIDs
                                'Verificar si hay Facturas que CANCELARON y actualizar las fechas de cancelación
                                If String.IsNullOrEmpty(CancelacionConfigInfo.GeneralConfig.DataSource) Then
                                    CancelacionCFDI.AutoCompletarInformacionComprobantes()
                                Else
                                    Me.AutoCompletarInformacionComprobantes(CancelacionConfigInfo.GeneralConfig.DataSource)
                                End If
                        End Select


                        ' ConsultedUUIDs stays Nothing for skipped projects and for other modes,
                        ' so nothing is merged for them.
                        If ConsultedUUIDs IsNot Nothing Then
                            For Each LastConsultedUUID As String In ConsultedUUIDs
                                If LoadedUUIDsDictionary.ContainsKey(proyecto.RFC) Then
                                    If Not LoadedUUIDsDictionary.Item(proyecto.RFC).Contains(LastConsultedUUID) Then
                                        LoadedUUIDsDictionary.Item(proyecto.RFC).Add(LastConsultedUUID)
                                    End If
                                Else
                                    LoadedUUIDsDictionary.Add(proyecto.RFC, New List(Of String)({LastConsultedUUID}))
                                End If
                            Next
                        End If


                    Next proyecto

                    ' The reload reflects the statuses the query just updated. The flag is True
                    ' only in supplier-sender mode.
                    FacturasGridControl.DataSource = LoadPendientes(TipoPendiente = Facturak.EntityObjects.CLS_FacturasCancelacion_Info.eTipoCancelacion.Facturak_CRONCancelaciones_fromProveedores_Sender)
                    FacturasGridView.BestFitColumns()

                    ' The latest verification time is recomputed across all projects because the
                    ' query may have updated it. The logic is the same as in Load.
                    Dim vLast As String
                    Dim vLastVerify As String = "1/01/01 00:00 AM"
                    For Each proyecto As CancelacionConfigProjectsConfig In CancelacionConfigInfo.ProjectsConfig
                        ChangeConfig99Connection(proyecto.ProjectId)

                        vLast = GetLastVerify()
                        If Not (IsNothing(vLast)) Then
                            If CType(vLastVerify, Date) < CType(vLast, Date) Then
                                vLastVerify = CType(vLast, Date)
                            End If
                        End If
                    Next proyecto

                    LabelControlConsulta.Text = "Última consulta: " & vLastVerify


                    If SplashScreenManager.IsSplashFormVisible Then
                        SplashScreenManager.CloseWaitForm()
                    End If

                    If IsAutomatic Then
                        Logs("MonitorDeCancelacionesPendientes", "Consulta SAT realizada correctamente.")
                    Else
                        MessageBox.Show("Consulta SAT realizada correctamente.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                End If

            Catch ex As Exception
                If SplashScreenManager.IsSplashFormVisible Then
                    SplashScreenManager.CloseWaitForm()
                End If

                If IsAutomatic Then
                    Logs("MonitorDeCancelacionesPendientes", ex.Message)
                Else
                    MessageBox.Show(ex.Message,
                        "Información",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Exclamation)
                End If

            Finally
                ' Runs on success, failure and every early Exit Sub. It closes any visible wait
                ' form and re-enables events. In automatic mode it closes the form, even when no
                ' query was made.
                If SplashScreenManager.IsSplashFormVisible Then
                    SplashScreenManager.CloseWaitForm()
                End If
                Me.SetProgramMessage(String.Empty)
                Me.Cursor = Cursors.Default
                bEnableEvents = True

                If IsAutomatic Then
                    Me.Close()
                End If

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Opens the stored format of exactly one selected invoice. It rejects an empty selection and a
    ''' selection with more than one invoice row.
    ''' </summary>
    Private Sub VerPDFBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles VerPDFBarButtonItem.ItemClick
        If bEnableEvents Then
            bEnableEvents = False
            Me.Cursor = Cursors.WaitCursor
            Dim SplashScreenManager As New DevExpress.XtraSplashScreen.SplashScreenManager(Me, GetType(LORVAVEX.MINETRA.WinForms.WaitForm1), True, False)
            Try
                Me.SetProgramMessage("Intentando visualizar la factura...")
                Dim FacturasToPrint As New List(Of Integer)
                Dim selectedRows() As Integer = FacturasGridView.GetSelectedRows
                For Each selectedRow As Integer In selectedRows
                    If Not FacturasGridView.IsGroupRow(selectedRow) Then
                        FacturasToPrint.Add(selectedRow)
                    End If
                Next
                If Not FacturasToPrint.Count > 0 Then
                    If SplashScreenManager.IsSplashFormVisible Then
                        SplashScreenManager.CloseWaitForm()
                    End If

                    MessageBox.Show("No se ha seleccionado ninguna factura para visualizar.",
                        "Información",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Information)

                    Exit Sub
                End If

                If FacturasToPrint.Count > 1 Then
                    If SplashScreenManager.IsSplashFormVisible Then
                        SplashScreenManager.CloseWaitForm()
                    End If

                    MessageBox.Show("Debe seleccionar solo una factura para visualizar.",
                        "Información",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Information)

                    Exit Sub
                End If

                SplashScreenManager.ShowWaitForm()
                SplashScreenManager.SetWaitFormCaption("Espere un momento...")
                SplashScreenManager.SetWaitFormDescription("Cargando Formato...")

                Dim GridViewRowHandle As Integer = FacturasToPrint.Item(0)

                Dim UUID As String = CStr(FacturasGridView.GetRowCellValue(GridViewRowHandle, "UUID".ToUpper()))
                Dim ComprobanteBookId As String = CStr(FacturasGridView.GetRowCellValue(GridViewRowHandle, "ComprobanteBookId".ToUpper()))
                ' The RFC column depends on the mode. ChangeConfig99ConnectionByRFC selects the
                ' matching project's connection, so the configuration read below belongs to that
                ' project.
                Dim _col_RFC As String = CStr(FacturasGridView.GetRowCellValue(GridViewRowHandle, If(TipoPendiente = Facturak.EntityObjects.CLS_FacturasCancelacion_Info.eTipoCancelacion.Facturak_CRONCancelaciones_ToClientes_Reception, "RFCEmisor".ToUpper(), "RFCReceptor".ToUpper())))

                ChangeConfig99ConnectionByRFC(_col_RFC)

                'Los formatos almacenados en Guardata
                Dim GeneralConfig As LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.Facturak.CLS_GeneralConfigInfo
                Dim vMGCFacturak As LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.Facturak.CLS_GeneralConfigBAL


                ' The configuration is loaded fresh after the connection switch, not taken from
                ' gGeneralConfig loaded in the constructor.
                vMGCFacturak = New LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.Facturak.CLS_GeneralConfigBAL
                GeneralConfig = vMGCFacturak.LoadGeneralConfiguracion()

                ' Tells VerFormato which Guardata project holds the stored formats.
                Dim projectIdDic As Dictionary(Of eDocNET.MOD_Funciones.eCFDModules, Integer) = New Dictionary(Of eDocNET.MOD_Funciones.eCFDModules, Integer)
                projectIdDic.Add(eDocNET.MOD_Funciones.eCFDModules.Guardata, GeneralConfig.IdGuardataProject)
                ' The wait form is closed before the viewer opens so it does not cover it.
                If SplashScreenManager.IsSplashFormVisible Then
                    SplashScreenManager.CloseWaitForm()
                End If

                ' The module is Facturak for client reception and Facturak_Cancelaciones
                ' otherwise. A non-numeric ComprobanteBookId makes CInt throw, which the Catch
                ' below reports.
                eDocNET.MOD_Funciones.VerFormato(projectIdDic, UUID, CInt(ComprobanteBookId), If(TipoPendiente = Facturak.EntityObjects.CLS_FacturasCancelacion_Info.eTipoCancelacion.Facturak_CRONCancelaciones_ToClientes_Reception, eDocNET.MOD_Funciones.eCFDModules.Facturak, eDocNET.MOD_Funciones.eCFDModules.Facturak_Cancelaciones), True)

            Catch ex As Exception
                If SplashScreenManager.IsSplashFormVisible Then
                    SplashScreenManager.CloseWaitForm()
                End If

                MessageBox.Show(String.Format("VerPDFBarButtonItem_ItemClick: {0}", ex.Message),
                       "Información",
                       MessageBoxButtons.OK,
                       MessageBoxIcon.Exclamation)
            Finally
                ' Closes any wait form left by an early exit or error and re-enables events for
                ' the next click.
                If SplashScreenManager.IsSplashFormVisible Then
                    SplashScreenManager.CloseWaitForm()
                End If
                Me.SetProgramMessage(String.Empty)
                bEnableEvents = True
                Me.Cursor = Cursors.Default
            End Try
        End If
    End Sub
#End Region
End Class
