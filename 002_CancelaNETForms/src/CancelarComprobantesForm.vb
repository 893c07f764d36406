' Loads comprobante rows from an Excel file or from the business layer, checks them, lets the user
' pick rows in a grid and runs a batch cancellation on a background thread. Both load paths put
' the table in dtDataSource and bind it to the grid; the Excel path also adds result columns and
' marks each row valid or invalid with an observation, and selection handling then refuses rows
' not marked valid. The Cancelar button both starts and stops: it starts CancelacionMasiva on a
' new thread through Callback and, while that thread is alive, asks it to cancel instead. The
' worker reports through Callback.GralCallBack into CallbackResponse, which moves the progress
' bar, writes results into the same DataRow objects the grid shows, and restores the buttons on
' finish, cancel or error. Each button handler clears bEnableEvents on entry and sets it again in
' Finally, so a second click while a handler runs is ignored.
Imports LORVAVEX.PROCNASA.BackgroundTask
Imports LORVAVEX.MINETRA.Satelites.CancelaNET.BusinessLayer
Imports DevExpress.XtraSplashScreen
Imports LORVAVEX.MINETRA.WinForms
Imports LORVAVEX.MINETRA.Tools
Imports DevExpress.XtraBars
Imports System.Threading
Imports System.ComponentModel
Imports LORVAVEX.EVRERA.Controls
Imports LORVAVEX.EVRERA.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.CancelaNET.EntityObjects
Imports DevExpress.Data
Imports DevExpress.XtraGrid
Imports System.Text.RegularExpressions
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.eFacturasWinForms.Forms

Public Class CancelarComprobantesForm

#Region "Constants"
    ''' <summary>
    ''' The pattern is anchored, so IsMatch accepts only text that is exactly one matching run. The
    ''' run is 3 or 4 letters (including &amp; and Ñ), two digits, a month 01-12, a day 01-31, two
    ''' letters or digits, then a digit or A. For example, "ABCD850715XY1" splits as ABCD, 85, 07,
    ''' 15, XY, 1.
    ''' </summary>
    Private Const RFCPattern As String = "^[A-Z&Ñ]{3,4}[0-9]{2}(0[1-9]|1[012])(0[1-9]|[12][0-9]|3[01])[A-Z0-9]{2}[0-9A]$"
    ''' <summary>
    ''' Hex groups of 8-4-4-4-12 characters, in either case. This pattern is anchored as well, so
    ''' surrounding text does not match.
    ''' </summary>
    Private Const UUIDPattern As String = "^[a-f0-9A-F]{8}-[a-f0-9A-F]{4}-[a-f0-9A-F]{4}-[a-f0-9A-F]{4}-[a-f0-9A-F]{12}$"
#End Region
#Region "Declarations"
    ''' <summary>
    ''' Table shared by both load handlers, CheckFields and the cancel handler; each load replaces
    ''' it, so rows from an earlier load are no longer the grid's source.
    ''' </summary>
    Private dtDataSource As DataTable
    ''' <summary>
    ''' Owns the worker thread and the cancellation flag; the cancel handler tests
    ''' ThreadToRun.IsAlive on it to decide whether a click means start or stop.
    ''' </summary>
    Private Callback As New CLS_BackgroundCallBack
    ''' <summary>
    ''' Created in Load, so any use before the form has loaded would find it Nothing.
    ''' </summary>
    Private LoadingSplash As CTRL_LoadingSplash
#End Region
#Region "Form Events"
    ''' <summary>
    ''' The handler must be attached before any task is started through Callback, otherwise the
    ''' worker's progress, row results and final step would reach no listener and the buttons would
    ''' stay in their running state.
    ''' </summary>
    Private Sub CancelarComprobantesForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        FormNameBarStaticItem.Caption = Me.Name ' Print the form name to identification
        'Background Handle
        AddHandler Callback.GralCallBack, AddressOf CallbackResponse
        'Set loading handle
        LoadingSplash = New CTRL_LoadingSplash(Me, CTRL_LoadingSplash.eLoadingType.Form, DevExpress.Utils.HorzAlignment.[Default])
    End Sub

#End Region

#Region "Form Ribbon Events"

    ''' <summary>
    ''' Lets the user pick a workbook, takes its first table, adds any missing result columns, runs
    ''' row validation and binds the result to the grid.
    ''' </summary>
    Private Sub CargarExcelBarButtonItem_ItemClick(sender As Object, e As ItemClickEventArgs) Handles CargarExcelBarButtonItem.ItemClick
        If bEnableEvents Then
            bEnableEvents = False
            Me.Cursor = Cursors.WaitCursor
            ' A new wait form manager per click; it is disposed in Finally whether or not the
            ' dialog was accepted.
            Dim mySplash As New SplashScreenManager(Me, GetType(WaitForm1), False, False)
            Try
                'Get File to import
                Dim Dialog As New OpenFileDialog()
                ' Only .xls and .xlsx files are offered; a cancelled dialog skips everything and
                ' goes straight to Finally.
                Dialog.Filter = "Excel | *.xls;*.xlsx"
                'Check DialogResult
                If Dialog.ShowDialog = System.Windows.Forms.DialogResult.OK Then
                    'Setup SplashScreen message.
                    mySplash.ShowWaitForm() 'Show SplashScreen
                    mySplash.SetWaitFormCaption("Espere un momento")
                    mySplash.SetWaitFormDescription("Cargando archivo de Excel...")
                    'Load Table
                    Dim dsDataSource As DataSet = CLS_Excel.GetExcelDataSet(Dialog.FileName)
                    'Check for a valid table.
                    If dsDataSource IsNot Nothing AndAlso dsDataSource.Tables.Count > 0 Then
                        'Set temporal table.
                        dtDataSource = dsDataSource.Tables(0)
                        If Not dtDataSource.Columns.Contains("Cancelado") Then '<-- Add the column just in case it doesn't exists.
                            dtDataSource.Columns.Add("Cancelado", GetType(Boolean)) '<-- Adding asked column.
                        End If
                        ' These columns receive worker results in CallbackResponse and validation
                        ' text in AttachValidationMessagesToTable; writing to a column the table
                        ' lacks would throw there, so they are added up front.
                        If Not dtDataSource.Columns.Contains("Estatus") Then dtDataSource.Columns.Add("Estatus")
                        If Not dtDataSource.Columns.Contains("EsCancelable") Then dtDataSource.Columns.Add("EsCancelable")
                        If Not dtDataSource.Columns.Contains("EstatusCancelacion") Then dtDataSource.Columns.Add("EstatusCancelacion")
                        If Not dtDataSource.Columns.Contains("Observaciones") Then dtDataSource.Columns.Add("Observaciones")
                        ' IsValid is typed Boolean because DataGridView_SelectionChanged applies
                        ' Not to it to decide whether a row may stay selected.
                        If Not dtDataSource.Columns.Contains("IsValid") Then dtDataSource.Columns.Add("IsValid", GetType(Boolean))
                        'Attach the table to the grid.
                        DataGridControl.DataSource = AttachValidationMessagesToTable(dtDataSource)
                        'Close the loading Wait Form.
                        If mySplash.IsSplashFormVisible Then mySplash.CloseWaitForm()
                        ' Its result is not used here; it only shows a message naming the first
                        ' required column the file lacks, and the grid stays bound.
                        Call CheckFields()
                    End If
                End If
            Catch ex As Exception
                If mySplash.IsSplashFormVisible Then mySplash.CloseWaitForm() 'Close the loading Wait Form.
                MessageBox.Show(String.Format("CargarExcelBarButtonItem_ItemClick: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Finally
                ' Hides the form level splash that CallbackResponse may have shown, as well as the
                ' wait form of this handler.
                LoadingSplash.Hide()
                If mySplash.IsSplashFormVisible Then mySplash.CloseWaitForm() 'Close the loading Wait Form.
                mySplash.Dispose()
                Me.Cursor = Cursors.Default
                bEnableEvents = True
            End Try
        End If
    End Sub

#Region "Carga de comprobantes vigentes"
    ''' <summary>
    ''' Fetches the current comprobantes from the business layer and binds them to the grid as
    ''' returned, without the extra columns or the validation pass that the Excel path adds.
    ''' </summary>
    Private Sub CargarPendientesBarButtonItem_ItemClick(sender As Object, e As ItemClickEventArgs) Handles CargarPendientesBarButtonItem.ItemClick
        If bEnableEvents Then
            bEnableEvents = False
            Me.Cursor = Cursors.WaitCursor
            Dim mySplash As New SplashScreenManager(Me, GetType(WaitForm1), False, False)
            Try
                'Setup SplashScreen message.
                mySplash.ShowWaitForm() 'Show SplashScreen
                mySplash.SetWaitFormCaption("Espere un momento")
                mySplash.SetWaitFormDescription("Cargando archivo vigentes...")
                'Initialize Business Logic
                Dim V_BAL As New CLS_ComprobantesACancelar_BAL
                'Gets Vigentes and attach them to the grid.
                dtDataSource = V_BAL.GetVigentes()
                ' Rows here get no IsValid value from this form, so selection filtering depends on
                ' what GetVigentes puts in that column.
                DataGridControl.DataSource = dtDataSource
                Call CheckFields() 'Check for required columns
                'Close the loading Wait Form.
                If mySplash.IsSplashFormVisible Then mySplash.CloseWaitForm()
                ' Shown after any successful fetch, even when CheckFields reported a missing
                ' column just before.
                MessageBox.Show("Carga completa.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                If mySplash.IsSplashFormVisible Then mySplash.CloseWaitForm() 'Close the loading Wait Form.
                MessageBox.Show(String.Format("CargarVigentesBarButtonItem_ItemClick: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Finally
                If mySplash.IsSplashFormVisible Then mySplash.CloseWaitForm() 'Close the loading Wait Form.
                mySplash.Dispose()
                Me.Cursor = Cursors.Default
                bEnableEvents = True
            End Try
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Start or stop of the batch, chosen by whether Callback still holds a live thread.
    ''' </summary>
    Private Sub CancelarBarButtonItem_ItemClick(sender As Object, e As ItemClickEventArgs) Handles CancelarBarButtonItem.ItemClick
        ' Cleared on entry and set again in Finally, so a double click cannot start two threads.
        If bEnableEvents Then
            bEnableEvents = False
            Try
                'Cancel
                If Callback.ThreadToRun IsNot Nothing AndAlso Callback.ThreadToRun.IsAlive Then
                    'Validamos el envio para cancelar solo una vez.
                    If Not Callback.CancellationPending Then
                        If MessageBox.Show("¿Detener el proceso de cancelación?", "Información", MessageBoxButtons.YesNo, MessageBoxIcon.Information) = Windows.Forms.DialogResult.Yes Then
                            'Asignando valor de cancel
                            If Callback.ThreadToRun.IsAlive Then
                                ' Only requests the stop; the worker ends on its own and reports
                                ' CANCELLED, which is when CallbackResponse restores the button.
                                Callback.CancelTask()
                                ProgramMessageBarStaticItem.Caption = "La cancelación está en proceso..."
                            Else
                                MessageBox.Show("El proceso ha finalizado o no se encuentra en ejecución.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                ProgramMessageBarStaticItem.Caption = String.Empty
                            End If
                        End If
                    End If
                Else
                    'Start
                    If Not CheckFields() Then Return 'Check for required fields
                    ' Group rows are skipped because they have no DataRow behind them and no Serie
                    ' or Folio to show.
                    Dim selectedRowIndexes As New List(Of Integer) 'This list will save the selected rows from the grid view.
                    For Each RowIndex In DataGridView.GetSelectedRows 'Get the selected items.
                        If Not DataGridView.IsGroupRow(RowIndex) Then 'Add only the items in the grid that are not a group row.
                            selectedRowIndexes.Add(RowIndex) 'Add the selected index.
                        End If
                    Next
                    Dim Msg As String = String.Empty
                    If selectedRowIndexes.Count > 0 Then
                        ' With one row the prompt names its Serie and Folio; with two or more it
                        ' only gives the count, for example "Ha seleccionado 3 comprobantes".
                        If selectedRowIndexes.Count = 1 Then '<-- If only one registry is selected, allow to cancel only one Registry.
                            Msg = String.Format("¿Iniciar proceso de cancelación/consulta del comprobante [Serie: {0}] [Folio: {1}]? " &
                                                "Este proceso puede consumir Folios.", DataGridView.GetRowCellValue(selectedRowIndexes(0), "Serie"),
                                                DataGridView.GetRowCellValue(selectedRowIndexes(0), "Folio"))
                        Else '<-- Allow to cancel a selected group of registries.
                            Msg = String.Format("Ha seleccionado {0} comprobantes. ¿Iniciar proceso de cancelación/consulta de todos " &
                                                "los comprobantes seleccionados? Este proceso puede consumir Folios.", selectedRowIndexes.Count)
                        End If
                        If MessageBox.Show(Msg, "Información", MessageBoxButtons.YesNo, MessageBoxIcon.Information) = Windows.Forms.DialogResult.Yes Then
                            'Start
                            Dim SelectedRows As New List(Of DataRow)
                            ' The selection is read a second time to collect the DataRow objects;
                            ' the worker writes its results back into these same rows, so the grid
                            ' updates in place.
                            For Each rowIndex In DataGridView.GetSelectedRows
                                If Not DataGridView.IsGroupRow(rowIndex) Then
                                    Dim dr = DirectCast(DataGridView.GetRow(rowIndex), DataRowView)
                                    SelectedRows.Add(dr.Row)
                                End If
                            Next
                            ' Both stay Nothing when every selected row already has a MotivoSAT,
                            ' and are passed that way to CancelacionMasiva.
                            Dim MotivoCancelacion As String
                            Dim Uuid As String
                            ' A single motive and UUID are asked for once and handed to the worker
                            ' for the whole batch; declining either prompt returns before anything
                            ' starts.
                            If HasAnyRowWithoutACancellationMotive(SelectedRows) Then
                                Msg = "Uno o mas comprobantes no tiene especificado el motivo de cancelación, " &
                                    "¿Desea capturarlo el motivo que aplicara para todos los comprobantes ahora?, " &
                                    "de presionar No se detendrá el proceso actual."
                                If MessageBox.Show(Msg, "Información", MessageBoxButtons.YesNo, MessageBoxIcon.Information) <> DialogResult.Yes Then Return
                                ' The Using block disposes the dialog once its two values have
                                ' been read.
                                Using frm As New xFEC830010
                                    If frm.ShowDialog <> DialogResult.OK Then
                                        MessageBox.Show("Proceso de cancelación de comprobante cancelado por el usuario", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                        Return
                                    End If
                                    MotivoCancelacion = frm.MotivoCancelacion
                                    Uuid = frm.UUID
                                End Using
                            End If
                            ' The load buttons are off while the worker runs, since loading would
                            ' replace dtDataSource under it; EnableControls in CallbackResponse
                            ' turns them on again.
                            Call DisableControls()
                            ProgressBarControl1.EditValue = 0
                            ' Image index 1 and the new caption show that the next click will stop
                            ' the task; the terminal steps in CallbackResponse set index 0 and the
                            ' start caption back.
                            CancelarBarButtonItem.LargeImageIndex = 1
                            CancelarBarButtonItem.Caption = "Detener proceso"
                            Dim Business As New CLS_ComprobantesACancelar_BAL
                            ' The lambda ignores its parameter and captures the row list,
                            ' Callback, motive and UUID; RunMethod receives the thread so later
                            ' clicks can test whether it is still alive.
                            Callback.RunMethod(New Thread(Sub(x) Business.CancelacionMasiva(SelectedRows, Callback, MotivoCancelacion, Uuid)))
                        End If
                    Else
                        MessageBox.Show("No ha seleccionado ningún comprobante.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                End If
            Catch ex As Exception
                MessageBox.Show(String.Format("CancelarBarButtonItem_ItemClick: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Finally
                bEnableEvents = True
            End Try
        End If
    End Sub

    ''' <summary>
    ''' True when any row has no usable MotivoSAT value.
    ''' </summary>
    Private Function HasAnyRowWithoutACancellationMotive(SelectedRowsList As List(Of DataRow)) As Boolean
        ' Field(Of String) returns Nothing for a DBNull cell, so IsNullOrEmpty catches both the
        ' null and the empty case; a table with no MotivoSAT column makes Field throw, which the
        ' caller's Catch reports.
        Return SelectedRowsList.Any(Function(x) IsDBNull(x.Field(Of String)("MotivoSAT")) OrElse String.IsNullOrEmpty(x.Field(Of String)("MotivoSAT")))
    End Function

    ''' <summary>
    ''' Called only when a batch starts; paired with EnableControls, which runs when the batch
    ''' reaches a final step.
    ''' </summary>
    Private Sub DisableControls()
        CargarExcelBarButtonItem.Enabled = False
        CargarPendientesBarButtonItem.Enabled = False
    End Sub

    ''' <summary>
    ''' Called from CallbackResponse on FINISHED, CANCELLED or ERROR.
    ''' </summary>
    Private Sub EnableControls()
        CargarExcelBarButtonItem.Enabled = True
        CargarPendientesBarButtonItem.Enabled = True
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Comprueba que los campos necesarios estén incluidos en la tabla.
    ''' </summary>
    ''' <returns>False si falta alguno de los campos requeridos.</returns>
    Private Function CheckFields() As Boolean
        'Check for a table.
        If dtDataSource Is Nothing Then
            ' With no table loaded the start path stops here, before any selection is read.
            MessageBox.Show("No se ha cargado correctamente la información.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        Else
            ' Columns are checked in a fixed order and the first missing one ends the check, so
            ' one call shows at most one message.
            If Not dtDataSource.Columns.Contains("FechaEmision") Then
                MessageBox.Show("La columna <FechaEmision> es requerida.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return False
            End If
            If Not dtDataSource.Columns.Contains("FechaTimbrado") Then
                MessageBox.Show("La columna <FechaTimbrado> es requerida.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return False
            End If
            If Not dtDataSource.Columns.Contains("Serie") Then
                MessageBox.Show("La columna <Serie> es requerida.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return False
            End If
            If Not dtDataSource.Columns.Contains("Folio") Then
                MessageBox.Show("La columna <Folio> es requerida.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return False
            End If
            If Not dtDataSource.Columns.Contains("RFCEmisor") Then
                MessageBox.Show("La columna <RFCEmisor> es requerida.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return False
            End If
            If Not dtDataSource.Columns.Contains("RFCReceptor") Then
                MessageBox.Show("La columna <RFCReceptor> es requerida.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return False
            End If
            If Not dtDataSource.Columns.Contains("UUID") Then
                MessageBox.Show("La columna <UUID> es requerida.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return False
            End If
            If Not dtDataSource.Columns.Contains("Total") Then
                MessageBox.Show("La columna <Total> es requerida.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return False
            End If
            Return True
        End If
    End Function

    ''' <summary>
    ''' Answer from the Callback while the cancellation process runs.
    ''' </summary>
    Private Sub CallbackResponse(sender As Object, BackgroundResponse As CLS_BackgroundResponse)
        ' Any failure while handling a step is shown in a message box instead of propagating to
        ' the caller.
        Try
            ' Dispatches on the step name sent by the worker; unknown step names fall through with
            ' no effect.
            Select Case BackgroundResponse.Response.StepCustom
                Case "SHOWLOADING" 'Shows a Wait screen
                    LoadingSplash.Show("Espere un momento", "Procesando...")
                Case "HIDELOADING" 'Hides the Wait Form
                    LoadingSplash.Hide()
                    ' This step also sets bEnableEvents, the same flag the button handlers use to
                    ' block nested clicks.
                    bEnableEvents = True
                ' All three steps share the same reset of progress, button and status text; only
                ' the closing message differs, chosen by the inner Select Case.
                Case "FINISHED", "CANCELLED", "ERROR"
                    ProgressBarControl1.EditValue = 100
                    CancelarBarButtonItem.LargeImageIndex = 0
                    CancelarBarButtonItem.Caption = "Iniciar proceso"
                    ProgramMessageBarStaticItem.Caption = String.Empty
                    EnableControls()
                    Select Case BackgroundResponse.Response.StepCustom
                        Case "ERROR"
                            MessageBox.Show(String.Format("El proceso terminó con error: {0}", BackgroundResponse.Response.MssgError), "Información", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        Case "CANCELLED"
                            MessageBox.Show("El proceso fue cancelado.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Case "FINISHED"
                            MessageBox.Show("Proceso finalizado correctamente.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End Select
                Case "PROGRESS"
                    ' Progress is not shown once a stop has been requested, so the status bar
                    ' keeps the "La cancelación está en proceso..." text.
                    If Not Callback.CancellationPending Then
                        If Not String.IsNullOrWhiteSpace(BackgroundResponse.Response.MssgGral) Then 'Update the message only if is not null.
                            LoadingSplash.SetCaption(BackgroundResponse.Response.MssgGral)
                        End If
                        ' Obj carries a zero based row index, hence the plus one. Example: Obj 4
                        ' and IntValue 20 give CurrentRow 5, a bar value of 5 * 100 / 20 = 25 and
                        ' the text "Procesando 5 de 20"; VB's / divides as Double, so 1 of 3 gives
                        ' 33.33...
                        Dim CurrentRow As Integer = CType(BackgroundResponse.Response.Obj, Integer) + 1
                        Dim TotalRows As Integer = BackgroundResponse.Response.IntValue
                        ' A zero total would make the percentage an infinite Double, so the bar
                        ' and text are left unchanged in that case.
                        If TotalRows > 0 Then
                            ProgressBarControl1.EditValue = ((CurrentRow * 100) / TotalRows) 'Calculate and set the percent number.
                            ProgramMessageBarStaticItem.Caption = String.Format("Procesando {0} de {1}", CurrentRow, TotalRows)
                            LoadingSplash.SetDescription(ProgramMessageBarStaticItem.Caption)
                        End If
                    End If
                Case "ROWUPDATE"
                    ' Expects a dictionary whose ROW key holds the grid's DataRow and whose ENTITY
                    ' key holds the result; a missing key throws KeyNotFoundException, which the
                    ' Catch below reports.
                    Dim vDic = TryCast(BackgroundResponse.Response.Obj, Dictionary(Of String, Object))
                    If vDic IsNot Nothing Then
                        ' Writing into this DataRow updates the grid directly because the row
                        ' belongs to the bound table; the five target columns must exist, as the
                        ' Excel load ensures.
                        Dim drResult = TryCast(vDic("ROW"), DataRow)
                        Dim Entity = TryCast(vDic("ENTITY"), CLS_ComprobantesACancelar_Info)
                        If drResult IsNot Nothing AndAlso Entity IsNot Nothing Then
                            drResult("Cancelado") = Entity.Cancelado
                            drResult("Estatus") = Entity.Estatus
                            drResult("EsCancelable") = Entity.EsCancelable
                            drResult("EstatusCancelacion") = Entity.EstatusCancelacion
                            drResult("Observaciones") = Entity.Observaciones
                        End If
                    End If
                ' Puts a per row text from the worker into Observaciones, replacing any validation
                ' message written there at load time.
                Case "ROWMESSAGE"
                    Dim drResult = TryCast(BackgroundResponse.Response.Obj, DataRow)
                    If drResult IsNot Nothing Then
                        drResult("Observaciones") = BackgroundResponse.Response.StrValue
                    End If
            End Select
        Catch ex As Exception
            MessageBox.Show(String.Format("CallbackResponse: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps rows not marked valid out of the selection, so they never reach the list the cancel
    ''' handler builds.
    ''' </summary>
    Private Sub DataGridView_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles DataGridView.SelectionChanged
        Try
            ' Only additions are checked. A row whose IsValid is False is unselected at once; any
            ' exception, for example from a cell that cannot be negated, is swallowed and the
            ' selection stays as it was.
            If e.Action = ComponentModel.CollectionChangeAction.Add AndAlso Not DataGridView.GetRowCellValue(e.ControllerRow, "IsValid") Then
                DataGridView.UnselectRow(e.ControllerRow)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The parameter shadows the field of the same name; the caller passes that field, so the rows
    ''' are marked in place and the same table is returned.
    ''' </summary>
    Private Function AttachValidationMessagesToTable(ByVal dtDataSource As DataTable) As DataTable
        Try
            ' An empty or missing table is returned unchanged.
            If dtDataSource IsNot Nothing AndAlso dtDataSource.Rows.Count > 0 Then
                For Each vRow As DataRow In dtDataSource.Rows
                    Dim vErrorMessage As String = GetValidationObservationsFromRow(vRow)
                    If String.IsNullOrEmpty(vErrorMessage) Then
                        vRow("IsValid") = True
                    Else
                        vRow("IsValid") = False
                        vRow("Observaciones") = vErrorMessage
                    End If
                Next
            End If
            ' Valid rows keep whatever Observaciones they already had; only invalid rows get the
            ' message written.
            Return dtDataSource
        Catch ex As Exception
            Throw New Exception(String.Format("AttachValidationMessagesToTable: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Returns the first problem found in the row, or an empty string when every check passes.
    ''' </summary>
    Private Function GetValidationObservationsFromRow(ByVal row As DataRow) As String
        ' Assigning the function name sets the default result, which is what comes back when
        ' control reaches End Function without an early Return.
        GetValidationObservationsFromRow = String.Empty
        Try
            ' Presence checks run first so that the format checks below never see an empty value;
            ' each Return ends the checks, so a row reports only one problem.
            If String.IsNullOrEmpty(row("FechaEmision").ToString) Then Return "Se requiere ingresar la fecha emision"
            If String.IsNullOrEmpty(row("FechaTimbrado").ToString) Then Return "Se requiere ingresar la fecha de timbrado"
            If String.IsNullOrEmpty(row("RFCEmisor").ToString) Then Return "Se requiere ingresar el RFC Emisor"
            If String.IsNullOrEmpty(row("RFCReceptor").ToString) Then Return "Se requiere ingresar el RFC Receptor"
            If String.IsNullOrEmpty(row("UUID").ToString) Then Return "Se requiere ingresar el UUID"
            If String.IsNullOrEmpty(row("Total").ToString) Then Return "Se requiere ingresar el Total"
            If String.IsNullOrEmpty(row("MotivoSAT").ToString) Then Return "Se requiere ingresar el Motivo de Cancelación"
            Dim vDate As DateTime
            ' Uses the current culture's date formats, so the same text may pass or fail depending
            ' on the machine's regional settings.
            If Not DateTime.TryParse(row("FechaEmision").ToString, vDate) Then Return "Fecha de emisión no valida."
            If Not DateTime.TryParse(row("FechaTimbrado").ToString, vDate) Then Return "Fecha de timbrado no valida."
            ' The pattern accepts upper case letters only, so "abcd850715xy1" fails while
            ' "ABCD850715XY1" passes.
            If Not Regex.IsMatch(row("RFCEmisor").ToString, RFCPattern) Then Return "RFC Emisor no valido"
            If Not Regex.IsMatch(row("RFCReceptor").ToString, RFCPattern) Then Return "RFC Receptor no valido"
            If Not Regex.IsMatch(row("UUID"), UUIDPattern) Then Return "UUID no valido"
            Dim vDouble As Double
            If Not Double.TryParse(row("Total").ToString, vDouble) Then Return "Total no valido"
            ' The raw MotivoSAT cell is first normalized by the business layer; the result must
            ' then be exactly one of the four codes, so "2" passes only if that call turns it into
            ' "02".
            Dim CancelationMotive As String = CLS_ComprobantesACancelar_BAL.TryGetValidCancellationMotive(row("MotivoSAT"))
            If New String() {"01", "02", "03", "04"}.Contains(CancelationMotive) = False Then Return $"Motivo de cancelación {CancelationMotive} no se encuentra en el catalogo, favor de ingresar un valor de 01, 02, 03 o 04 para MotivoSAT"
            ' Motive 01 needs a FolioSustitucion that is not empty; a value made only of spaces
            ' still passes here.
            If CancelationMotive = "01" AndAlso String.IsNullOrEmpty(row("FolioSustitucion").ToString) Then Return "Se requiere ingresar el Folio de Sustitución"
            ' Other motives must leave FolioSustitucion blank. Example: MotivoSAT 02 with
            ' FolioSustitucion "ABC" is rejected, while 02 with an empty or space only value
            ' passes.
            If CancelationMotive <> "01" AndAlso Not String.IsNullOrWhiteSpace(row("FolioSustitucion").ToString) Then Return "El folio sustitución solo se requiere cuando la cancelación sea por motivo 01"
        Catch ex As Exception
            ' Any exception, such as a column missing from the table, is rethrown with the method
            ' name added and reaches the load handler's message box through
            ' AttachValidationMessagesToTable.
            Throw New Exception(String.Format("GetValidationObservationsFromRow: {0}", ex.Message))
        End Try
    End Function

#End Region

End Class
