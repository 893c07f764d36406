' Drives a monitor form for CFDI cancellations that can span several projects, each identified by
' an RFC. LoadXMLConfig must run first because it fills CancelacionConfigInfo, which both
' LoadPendientes and the RFC lookups read. Before any data access for a project,
' ChangeConfig99Connection overwrites the global CONFIG connection settings, so business objects
' created afterwards talk to that project. LoadPendientes builds a Header/Details dataset and
' hands UI work to the Callback as StepCustom events. The status button reloads one selected
' document under its own project's connection and asks CLS_ComprobanteBAL.GetCfdiStatus for its
' current status.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.Facturak
Imports LORVAVEX.PROCNASA.BackgroundTask
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Chk_Net.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.CHK_NET.EntityObjects
Imports LORVAVEX.MINETRA.WinForms
Imports LORVAVEX.MINETRA.Satelites.Facturak
Imports LORVAVEX.MINETRA.Satelites.Facturak.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Facturak.eFacturasWinForms
Imports LORVAVEX.MINETRA.Satelites.CancelaNET.EntityObjects

Partial Public Class CancelacionMonitorForm
    Inherits LORVAVEX.MINETRA.WinForms.eBookGeneralRibbonForm

    ''' <summary>
    ''' Maps a project RFC to the UUIDs to reload. When it is null or empty, LoadPendientes queries
    ''' every pending cancellation instead. When it is non-empty, an RFC missing from it yields no
    ''' rows for that project.
    ''' </summary>
    Private LoadedUUIDsDictionary As System.Collections.Generic.Dictionary(Of String, System.Collections.Generic.List(Of String))
    ''' <summary>
    ''' Project list and general settings filled by LoadXMLConfig; LoadPendientes and both RFC
    ''' lookups dereference it without a null check.
    ''' </summary>
    Private CancelacionConfigInfo As CLS_CancelacionConfig_Info
    ''' <summary>
    ''' Receives every progress, column, form, error and loading step of LoadPendientes as a
    ''' StepCustom event.
    ''' </summary>
    Private Callback As LORVAVEX.PROCNASA.BackgroundTask.CLS_BackgroundCallBack
    Private CancelacionBAL As CLS_CancelacionCFDI
    Private splash As DevExpress.XtraSplashScreen.SplashScreenManager

    Private Sub StatusBarButtonItem_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles StatusBarButtonItem.ItemClick
        ' Re-entrancy guard: clicks are ignored while bEnableEvents is False, and the Finally
        ' block restores it on every exit, including the early Returns.
        If Not bEnableEvents Then Return
        bEnableEvents = False
        Try

            Dim Indexes As New List(Of Integer)
            ' Group rows of a grouped grid can be selected but carry no document, so only data row
            ' handles are collected.
            For ite As Integer = 0 To FacturasGridView.GetSelectedRows().Length - 1
                If Not FacturasGridView.IsGroupRow(FacturasGridView.GetSelectedRows()(ite)) Then Indexes.Add(FacturasGridView.GetSelectedRows()(ite))
            Next
            If Not Indexes.Count > 0 Then
                If splash.IsSplashFormVisible Then splash.CloseWaitForm()
                MessageBox.Show("No se ha seleccionado ningún comprobante.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            ' Exactly one document is allowed; for example, two selected data rows show a message
            ' and stop here.
            If Indexes.Count > 1 Then
                If splash.IsSplashFormVisible Then splash.CloseWaitForm()
                MessageBox.Show("Debe seleccionar solo un comprobante.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            Dim Index As Integer = Indexes.Item(0)
            ' Emitidas uses the issuer RFC and any other mode uses the receiver RFC; that RFC
            ' chooses which project's connection is switched in.
            Dim rfc As String = FacturasGridView.GetRowCellValue(Index, If(TipoPendiente = CLS_FacturasCancelacion_Info.eTipoCancelacion.Emitidas, "RFCEmisor", "RFCReceptor").ToUpper)
            ' Must run before the business object below is created so the lookup hits that RFC's
            ' project. It throws when no project matches, and the Catch shows that message as a
            ' warning.
            ChangeConfig99ConnectionByRFC(rfc)
            Dim facturasBAL As New CLS_FacturasCancelacion_BAL
            ' The document is reloaded from the database by NUM_DOC; nothing is read from the grid
            ' except that key and the RFC.
            Dim CancelacionInfo As CLS_FacturasCancelacion_Info = facturasBAL.GetEntityObject(FacturasGridView.GetRowCellValue(Index, "NUM_DOC".ToUpper))
            If CancelacionInfo Is Nothing Then
                MessageBox.Show("Ocurrió un conflicto al buscar el comprobante, verifique que el comprobante se encuentre guardado en el sistema.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            ' Issuer, receiver and UUID must be non-blank; Total is passed to the status query as
            ' it is.
            If (String.IsNullOrWhiteSpace(CancelacionInfo.RFCEmisor) OrElse String.IsNullOrWhiteSpace(CancelacionInfo.RFCReceptor)) OrElse String.IsNullOrWhiteSpace(CancelacionInfo.UUID) Then
                MessageBox.Show("Es necesario que el comprobante tenga los siguientes datos: RFCEmisor, RFCReceptor, Total, UUID. Verifique e intente nuevamente.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            ' A separate wait form parented to the owner form, disposed by the Using block once
            ' the status is shown.
            Using waitScreenManager As New DevExpress.XtraSplashScreen.SplashScreenManager(Me.ParentForm, GetType(WaitForm1), False, False)
                waitScreenManager.ShowWaitForm()
                waitScreenManager.SetWaitFormCaption("Espere un momento...")
                waitScreenManager.SetWaitFormDescription("Consultando estatus de comprobante")
                Dim Status = CLS_ComprobanteBAL.GetCfdiStatus(CancelacionInfo.RFCEmisor, CancelacionInfo.RFCReceptor, CancelacionInfo.Total, CancelacionInfo.UUID)
                waitScreenManager.CloseWaitForm()
                If Status Is Nothing Then
                    MessageBox.Show("No fue posible obtener un estatus.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If

                With Status
                    ' Argument {0} is vbCrLf, so each of the eight status fields appears on its
                    ' own line.
                    MessageBox.Show(String.Format("RfcEmisor: {1}{0}RfcReceptor: {2}{0}Total: {3}{0}UUID: {4}{0}CodigoEstatus: {5}{0}Estado: {6}{0}EsCancelable: {7}{0}EstatusCancelacion: {8}", vbCrLf, .RfcEmisor, .RfcReceptor, .Total, .UUID, .CodigoEstatus, .Estado, .EsCancelable, .EstatusCancelacion), "Estatus CFDI", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End With
            End Using
        Catch ex As Exception
            ' Any exception, including the RFC lookup errors above, ends up here with the method
            ' name as a prefix.
            MessageBox.Show($"StatusBarButtonItem_ItemClick: {ex.Message}", "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            bEnableEvents = True
        End Try
    End Sub

    ''' <summary>
    ''' For each configured project: switch the connection, load rows, add the computed columns and
    ''' merge them into Header. Then load detail rows for that project's NUM_DOC values into
    ''' Details. OnlyInProcess reaches only GetCancelacionesPendientes and has no effect when the
    ''' UUID map is used.
    ''' </summary>
    Public Sub LoadPendientes(Optional ByVal OnlyInProcess As Boolean = False)
        Try
            Callback.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "SHOWLOADING"})
            Dim Ds As New DataSet
            Dim dtCancelacion As New DataTable
            Dim dtCancelacionD As New DataTable
            For Each ConfigProyect In CancelacionConfigInfo.ProjectsConfig
                ' A failed connection aborts the whole load through the Catch. SHOWFORM is never
                ' fired, so rows already merged from earlier projects are not shown.
                If Not ChangeConfig99Connection(ConfigProyect.ProjectId) Then Throw New Exception($"No fue posible conectar con el proyecto configurado con el RFC: {ConfigProyect.RFC}.")
                ' Created after the switch so it uses this project's connection.
                Dim facturasBAL As New CLS_FacturasCancelacion_BAL
                Dim dt As DataTable = Nothing
                If LoadedUUIDsDictionary Is Nothing OrElse Not LoadedUUIDsDictionary.Count > 0 Then
                    dt = facturasBAL.GetCancelacionesPendientes(TipoPendiente, OnlyInProcess)
                Else
                    If LoadedUUIDsDictionary.ContainsKey(ConfigProyect.RFC) AndAlso LoadedUUIDsDictionary(ConfigProyect.RFC) IsNot Nothing AndAlso LoadedUUIDsDictionary(ConfigProyect.RFC).Count > 0 Then
                        dt = facturasBAL.GetCancelaciones(LoadedUUIDsDictionary(ConfigProyect.RFC))
                    End If
                End If
                If Not dt Is Nothing Then
                    ' Columns are added only when absent so the tables merged from several
                    ' projects share one schema; their values are computed in the loop below.
                    If Not dt.Columns.Contains("ESTATUS") Then dt.Columns.Add("ESTATUS", GetType(String))
                    If Not dt.Columns.Contains("MENSAJE") Then dt.Columns.Add("MENSAJE", GetType(String))
                    If Not dt.Columns.Contains("CFDIENPRODUCCION") Then dt.Columns.Add("CFDIENPRODUCCION", GetType(Boolean))
                    Dim FacturasNumIndex As New List(Of Integer)
                    Const NumDocColumn As String = "NUM_DOC"
                    Dim UUIDColumn As String = dt.Columns.Item("UUID").Ordinal.ToString
                    Dim GeneralConfigBAL As New CLS_GeneralConfigBAL
                    Dim GeneralConfigInfo As CLS_GeneralConfigInfo = GeneralConfigBAL.LoadGeneralConfiguracion()
                    ' Fired once per project whose general configuration is not in production.
                    If Not GeneralConfigInfo.CFDIEnProduccion Then Callback.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "SHOWCOLUMN"})
                    Dim Index As Integer = 0
                    For Each XRow As DataRow In dt.Rows
                        ' Percentage of rows done. For example, row index 2 of 8 gives 100*3/8 =
                        ' 37.5, which CInt rounds to 38. Math.Max keeps the divisor at least 1.
                        Callback.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "PROGRESS", .MssgGral = "Espere un momento", .MssgDet = $"Procesando {Index + 1} de {dt.Rows.Count}", .IntValue = CInt(100 * (Index + 1) / Math.Max(1, dt.Rows.Count))})
                        If Not IsDBNull(XRow.Item(NumDocColumn.ToUpper)) Then
                            ' DBNull keys are skipped and each NUM_DOC is kept once; this
                            ' per-project list feeds GetCancelacionesDetails.
                            If Not FacturasNumIndex.Contains(XRow.Item(NumDocColumn.ToUpper)) Then FacturasNumIndex.Add(XRow.Item(NumDocColumn.ToUpper))
                        End If
                        ' The CType conversion expects a non-null ESTATUSCANCELACION; a DBNull
                        ' there throws and ends the load with an ERROR event.
                        Dim EstatusCancelacion As String = CLS_CancelacionCFDI.GetEstatusCancelacion(CType(XRow.Item("EstatusCancelacion".ToUpper), LORVAVEX.MINETRA.Satelites.Facturak.CLS_ComprobanteInfo.eEstatusCancelacion))
                        XRow.Item("ESTATUS") = EstatusCancelacion
                        ' A blank issuer RFC marks a cancellation row that has no matching
                        ' document in the system.
                        If String.IsNullOrWhiteSpace(XRow.Item("RFCEmisor".ToUpper).ToString) Then XRow.Item("MENSAJE") = $"^ El comprobante no se encuentra en el sistema."
                        XRow.Item("CFDIENPRODUCCION") = GeneralConfigInfo.CFDIEnProduccion
                        Index += 1
                    Next
                    Callback.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "PROGRESS", .MssgGral = $"Finalizado con {ConfigProyect.RFC}", .MssgDet = $"Recupeados {Index} de {dt.Rows.Count}", .IntValue = 100})
                    ' Appends this project's rows to the accumulated header table; the first merge
                    ' supplies the schema.
                    dtCancelacion.Merge(dt)
                    ' Details are fetched here while the connection still points at this project.
                    Dim dt2 As DataTable = facturasBAL.GetCancelacionesDetails(FacturasNumIndex)
                    If Not dt2 Is Nothing Then dtCancelacionD.Merge(dt2)
                End If
            Next
            dtCancelacion.TableName = "Header"
            dtCancelacionD.TableName = "Details"
            Ds.Tables.Add(dtCancelacion)
            Ds.Tables.Add(dtCancelacionD)

            ' The relation is added only when both key columns exist; for example, if every
            ' project returned nothing, Header has no columns and no relation is made. False
            ' creates no constraints, so detail rows whose UUID_ has no header match are still
            ' accepted.
            If dtCancelacion.Columns.Contains("UUID") AndAlso dtCancelacionD.Columns.Contains("UUID_") Then
                Dim Relation As New System.Data.DataRelation("FoliosConsumidos", dtCancelacion.Columns.Item("UUID"), dtCancelacionD.Columns.Item("UUID_"), False)
                Ds.Relations.Add(Relation)
            End If

            ' Any Header field the grid view lacks gets a hidden grid column, delivered through
            ' ADDCOLUMN; the view itself is only read here.
            For Each Col As System.Data.DataColumn In Ds.Tables.Item("Header").Columns
                Dim gridcol As Object
                gridcol = FacturasGridView.Columns.ColumnByFieldName(Col.ColumnName)
                If gridcol Is Nothing Then
                    Dim newcol As New DevExpress.XtraGrid.Columns.GridColumn
                    newcol.FieldName = Col.ColumnName
                    newcol.Caption = Col.Caption
                    newcol.Visible = False
                    Callback.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "ADDCOLUMN", .Obj = newcol})
                End If
            Next

            ' Fired before the status loop below, which rewrites ESTATUS in this same DataTable
            ' after the receiver already has it.
            Callback.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "SHOWFORM", .Obj = Ds.Tables.Item("Header")})

            For Each row As System.Data.DataRow In Ds.Tables.Item("Header").Rows
                Dim Status As String = row.Item("ESTATUS").ToString()
                ' SIN and CON are tested first, so those statuses keep their text even if they
                ' also contain RECHA, ACEPTA or PROCESO. A status matching none of the tests also
                ' stays unchanged.
                If Status.ToUpper.Contains("SIN") OrElse Status.ToUpper.Contains("CON") Then
                    Continue For
                ElseIf Status.ToUpper.Contains("RECHA") Then
                    row.Item("ESTATUS") = "Rechazado"
                ElseIf Status.ToUpper.Contains("ACEPTA") Then
                    row.Item("ESTATUS") = "Aceptado"
                ElseIf Status.ToUpper.Contains("PROCESO") Then
                    row.Item("ESTATUS") = "En proceso"
                End If
            Next
        Catch ex As System.Exception
            ' HIDELOADING follows in the Finally block, so the loading indicator is hidden on
            ' success and on error alike.
            Callback.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "ERROR", .StrValue = $"LoadPendientes: {ex.Message}"})
        Finally
            Callback.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "HIDELOADING"})
        End Try
    End Sub

    ''' <summary>
    ''' Builds a default single project from the company RFC and the current ProjectCode and passes
    ''' it to LoadOrSaveFromFile with a file name per project code. The returned object replaces the
    ''' field. Throws when no company information exists.
    ''' </summary>
    Public Sub LoadXMLConfig()
        CancelacionConfigInfo = New CLS_CancelacionConfig_Info
        Dim companiaInfo = (New CLS_CompaniaBAL).GetCompaniaInfo
        If companiaInfo Is Nothing Then Throw New Exception("No se encuentra la configuración de la Empresa, primero debe configurar su RFC")
        CancelacionConfigInfo.ProjectsConfig = New List(Of CancelacionConfigProjectsConfig)
        CancelacionConfigInfo.ProjectsConfig.Add(New CancelacionConfigProjectsConfig With {.RFC = companiaInfo.Rfc, .ProjectId = CInt(LORVAVEX.PROCNASA.[GLOBAL].CONFIG.ProjectCode)})
        CancelacionConfigInfo = CancelacionConfigInfo.LoadOrSaveFromFile(String.Format("CancelacionConfig_{0}.xml", LORVAVEX.PROCNASA.[GLOBAL].CONFIG.ProjectCode))
        ' Zero or one project from the file is reset to the company default, so a single-project
        ' setup always uses the current company RFC and ProjectCode.
        If Not CancelacionConfigInfo.ProjectsConfig.Count > 1 Then
            CancelacionConfigInfo.ProjectsConfig.Clear()
            CancelacionConfigInfo.ProjectsConfig.Add(New CancelacionConfigProjectsConfig With {.RFC = companiaInfo.Rfc, .ProjectId = CInt(LORVAVEX.PROCNASA.[GLOBAL].CONFIG.ProjectCode)})
        End If

        ' Attemps is zeroed whenever more than one project is configured.
        If CancelacionConfigInfo.ProjectsConfig.Count > 1 Then CancelacionConfigInfo.GeneralConfig.Attemps = 0
    End Sub

    ''' <summary>
    ''' Looks the project up in the local system first and then through the license service. On
    ''' success it overwrites the global CONFIG connection settings and returns True. A ProjectId of
    ''' 0 or less, a missing project, or any exception returns False, and exceptions are swallowed.
    ''' </summary>
    Public Function ChangeConfig99Connection(ByVal ProjectId As Integer) As Boolean
        Try
            If ProjectId > 0 Then
                Dim licenseProxy = New CLS_LicenseServiceProxy
                licenseProxy.LicenseServiceActive()
                Dim BAL As New CLS_Project
                Dim ProjectInfo = BAL.GetProjectFromSys(ProjectId)
                If ProjectInfo Is Nothing Then ProjectInfo = licenseProxy.GetProject(ProjectId)
                If ProjectInfo IsNot Nothing AndAlso ProjectInfo.Id > 0 Then
                    With LORVAVEX.PROCNASA.[GLOBAL].CONFIG
                        .DbEstuder = ProjectInfo.EstuderDatabase
                        .DbPass = ProjectInfo.PasswordDatabase
                        .DbSystem = ProjectInfo.EbookDatabase
                        .ProjectName = ProjectInfo.ConfigurationName
                        .Server = ProjectInfo.EbookServer
                        .ServerEstuder = ProjectInfo.EstuderServer
                        .ServerPassword = ProjectInfo.PasswordServer
                        .Username = ProjectInfo.EbookUser
                        .UsernameEstuder = ProjectInfo.EstuderUser
                        .UsernamePassword = ProjectInfo.PasswordUser
                        .Password = ProjectInfo.EbookPassword
                        .PasswordEstuder = ProjectInfo.EstuderPassword
                        .PasswordPassword = ProjectInfo.PasswordPassword
                        .LicenseCode = ProjectInfo.IdSerial.ToString
                        .ProjectCode = ProjectInfo.Id
                        .LicenseObjectId = ProjectInfo.LicenseObjectId
                        .LicenseSerial = ProjectInfo.LicenseSerial
                        ' The three connection strings are built from the project's system,
                        ' Estuder and password server credentials.
                        .SystemConnectionString = SqlHelper.BuildSQLConnectionString(ProjectInfo.EbookServer, ProjectInfo.EbookUser, ProjectInfo.EbookPassword, ProjectInfo.EbookDatabase)
                        .EstuderConnectionString = SqlHelper.BuildSQLConnectionString(ProjectInfo.EstuderServer, ProjectInfo.EstuderUser, ProjectInfo.EstuderPassword, ProjectInfo.EstuderDatabase)
                        .PassConnectionString = SqlHelper.BuildSQLConnectionString(ProjectInfo.PasswordServer, ProjectInfo.PasswordUser, ProjectInfo.PasswordPassword, ProjectInfo.PasswordDatabase)
                        ' The CONN_STRING aliases map SIST to the Estuder string, PASS to the
                        ' password string and BOOK to the system string.
                        .CONN_STRING_SIST = .EstuderConnectionString
                        .CONN_STRING_PASS = .PassConnectionString
                        .CONN_STRING_BOOK = .SystemConnectionString
                    End With

                    Return True
                End If
            End If
        Catch
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Finds the project by exact, case-sensitive RFC and switches to it. It throws on every
    ''' failure, so callers depend on the exception rather than a return value. The message differs
    ''' between multi-project and single-project setups.
    ''' </summary>
    Private Sub ChangeConfig99ConnectionByRFC(ByVal RFC As String)
        Dim Config = CancelacionConfigInfo.ProjectsConfig.Find(Function(v) v.RFC = RFC)
        If Config IsNot Nothing Then
            If Not ChangeConfig99Connection(Config.ProjectId) Then Throw New Exception($"No fue posible conectar con el proyecto configurado con el RFC: {RFC}.")
        Else
            If CancelacionConfigInfo.ProjectsConfig.Count > 1 Then
                Throw New Exception($"No se encuentra el proyecto configurado con el RFC: {RFC}, revisar el XML de configuración del monitor.")
            Else
                Throw New Exception($"El comprobante con el RFCReceptor: {RFC} no corresponde a la compañia configurada.")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets fresh invoice and Guardata helper objects on the given instance, which must not be
    ''' Nothing.
    ''' </summary>
    Private Sub InstanceCancelacionCFDI(ByRef CancelacionBAL As CLS_CancelacionCFDI)
        Dim invoices As New CLS_Invoices()
        Dim InterfaceGuardata As New CLS_Interface2Guardata
        CancelacionBAL.InvoiceFunctions = invoices
        CancelacionBAL.Interface2Guardata = InterfaceGuardata
    End Sub

    ''' <summary>
    ''' Find returns Nothing when no project has this exact RFC, so the RFC must be configured or
    ''' reading ProjectId throws.
    ''' </summary>
    Private Function GetProjectId(ByVal RFC As String) As Integer
        Dim config As CancelacionConfigProjectsConfig = CancelacionConfigInfo.ProjectsConfig.Find(Function(x) x.RFC = RFC)
        Return config.ProjectId
    End Function

End Class
