' Answers pending cancellation requests in bulk, notifies suppliers, refreshes the pending grid,
' runs an external download tool, signs into the SAT portal and writes daily log files.
' RespuestaMultiple never touches controls; it reports every step through Callback events
' (SHOWLOADING, PROGRESS, UPDATEROW, SETROWMESSAGE, FINISHED, ERROR, HIDELOADING), and the
' receiver turns them into UI changes. Data access for a receiver RFC follows a call to
' ChangeConfig99ConnectionByRFC, and the business objects are rebuilt after each switch.
' ActualizarTabla reloads the grid and regroups its UUIDs by counterpart RFC in
' LoadedUUIDsDictionary. LOG and BitProcessAutomatic append timestamped lines to one file per day.
Imports CancelaNET.Forms.SATProcess
Imports MinetraPresentation.Forms
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.Facturak
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks
Imports LORVAVEX.MINETRA.eBOOK.Business
Imports LORVAVEX.MINETRA.Satelites.CancelaNET
Imports LORVAVEX.MINETRA.Satelites.CancelaNET.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.CancelaNET.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Facturak
Imports LORVAVEX.MINETRA.Satelites.Facturak.Business
Imports LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Facturak.EntityObjects
Imports LORVAVEX.PROCNASA.BackgroundTask
Imports LORVAVEX.PROCNASA.GLOBAL
Imports System.Threading

Partial Public Class PendingCancellationsForm
    Inherits LORVAVEX.MINETRA.WinForms.eBookGeneralRibbonForm

#Region "Variables"
    ''' <summary>
    ''' Channel for progress and result events raised by RespuestaMultiple; it must be assigned
    ''' before that method runs, because even the Finally block fires through it.
    ''' </summary>
    Private Callback As CLS_BackgroundCallBack
    ''' <summary>
    ''' Splash shown while the external download tool runs; kept as a field so the Catch block in
    ''' EnviarUUIDAuditaNEt can hide it.
    ''' </summary>
    Private SplashDownloadUUID As LORVAVEX.EVRERA.Controls.CTRL_LoadingSplash

#End Region

#Region "Rspuestas Multi"


    ''' <summary>
    ''' CorreoProveedor and Motivo are only used when exactly one row is answered; with several rows
    ''' each supplier's stored email and a fixed reason text are used. A failing row is reported
    ''' with SETROWMESSAGE and the loop moves on, so one bad row never stops the rest.
    ''' </summary>
    Private Sub RespuestaMultiple(UUIDList As List(Of String), CancelacionesPendientes As DataTable, AceptarCancelacion As Boolean, Optional CorreoProveedor As String = Nothing, Optional Motivo As String = Nothing)
        Try
            ' HIDELOADING is fired in the Finally block, so this loading indicator is closed on
            ' every exit path.
            Callback.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "SHOWLOADING"})
            Dim UUIDListSQL As String = String.Empty
            ' Builds a quoted filter list, skipping blank entries and doubling single quotes; for
            ' example "a", "" and "b'c" give 'a','b''c'.
            For Each l In UUIDList
                If Not String.IsNullOrWhiteSpace(l) Then
                    If Not String.IsNullOrWhiteSpace(UUIDListSQL) Then UUIDListSQL &= ","
                    UUIDListSQL &= String.Format("'{0}'", l.Replace("'", "''"))
                End If
            Next
            ' Sorting by receiver RFC places rows of the same receiver next to each other, so the
            ' connection switch and object rebuild below happen once per receiver instead of once
            ' per row.
            Dim Rows() As DataRow = CancelacionesPendientes.Select(String.Format("UUID in ({0})", UUIDListSQL), "RFCReceptor".ToUpper)

            Dim RFCReceptorPrevious As String = String.Empty
            Dim RFCReceptor As String = String.Empty
            Dim CFGBAL As CLS_GeneralConfigBAL = Nothing
            Dim CFG As CLS_GeneralConfigInfo = Nothing
            Dim CompBAL As CLS_ComprobanteBAL = Nothing
            Dim CancelBAL As CLS_FacturasCancelacion_BAL = Nothing
            Dim SupplierBAL As CLS_SupplierBAL = Nothing
            Dim CancelacionCFDI As CLS_CancelacionCFDI = Nothing
            Dim MsgBAL As CLS_gMaestraObservaciones_BAL = Nothing
            ' Caches supplier email by issuer RFC for this run, so each supplier is looked up at
            ' most once.
            Dim LoadedEmails As New Dictionary(Of String, String)
            Dim Responded As Integer = 0

            Dim MsgEmail As String
            For r As Integer = 0 To Rows.Length - 1
                Dim row As DataRow = Rows(r)
                Try
                    ' Percentage of rows started; with 3 rows the first reports 100 * 1 / 3, about
                    ' 33, and the last reports 100. Math.Max guards against a zero divisor.
                    Callback.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "PROGRESS", .MssgGral = "Espere un momento", .MssgDet = String.Format("Procesando {0} de {1}", r + 1, Rows.Count), .IntValue = 100 * (r + 1) / Math.Max(1, Rows.Length)})
                    RFCReceptor = row("RFCReceptor".ToUpper).ToString()
                    ' Rebuilds every business object and reloads the general configuration after
                    ' switching to the new receiver's connection, so no object keeps working
                    ' against the previous receiver.
                    If Not RFCReceptor = RFCReceptorPrevious Then
                        ChangeConfig99ConnectionByRFC(RFCReceptor)
                        CompBAL = New CLS_ComprobanteBAL
                        CancelBAL = New CLS_FacturasCancelacion_BAL
                        SupplierBAL = New CLS_SupplierBAL
                        CancelacionCFDI = New CLS_CancelacionCFDI
                        InstanceCancelacionCFDI(CancelacionCFDI)
                        MsgBAL = New CLS_gMaestraObservaciones_BAL
                        CFGBAL = New CLS_GeneralConfigBAL
                        CFG = CFGBAL.LoadGeneralConfiguracion
                        RFCReceptorPrevious = RFCReceptor
                    End If
                    Dim CancelInfo As CLS_FacturasCancelacion_Info = CancelBAL.GetEntityObject(row("NUM_DOC".ToUpper))
                    If CancelInfo Is Nothing Then Throw New Exception("No se encontró el comprobante.")
                    ' Only requests still pending may be answered; anything else is rejected per
                    ' row with this message.
                    If CancelInfo.EstatusCancelacion <> CLS_ComprobanteInfo.eEstatusCancelacion.EnPendiente Then Throw New Exception("El comprobante ya ha sido respondido o no se encuentra en proceso de cancelación.")
                    If String.IsNullOrWhiteSpace(CancelInfo.RFCEmisor) Then Throw New Exception("El comprobante no se encuentra en el sistema. Importe el comprobante correspondiente en uno de los sistemas e intente nuevamente (Guardata, AuditaNet, ValidaNet).")
                    MsgEmail = String.Empty
                    If AceptarCancelacion Then
                        ' The real accept call is made only when the configuration exists and
                        ' marks production; otherwise a test note goes into the row message
                        ' instead. Both paths count as responded.
                        If CFG IsNot Nothing AndAlso CFG.CFDIEnProduccion = True Then
                            CancelacionCFDI.AceptarCancelacion(CancelInfo.UUID, "")
                        Else
                            If Not String.IsNullOrWhiteSpace(MsgEmail) Then MsgEmail &= ", "
                            MsgEmail &= String.Format("Prueba de Aceptación Completa.")
                        End If
                    Else
                        If CFG IsNot Nothing AndAlso CFG.CFDIEnProduccion = True Then
                            CancelacionCFDI.RechazarCancelacion(CancelInfo.UUID, "")
                        Else
                            If Not String.IsNullOrWhiteSpace(MsgEmail) Then MsgEmail &= ", "
                            MsgEmail &= String.Format("Prueba de Rechazo Completa.")
                        End If
                    End If
                    Responded += 1
                    ' Reloads the record after the answer so the status shown and the notification
                    ' decision use the stored state, not the one read before the call.
                    CancelInfo = CancelBAL.GetEntityObject(CancelInfo.Id)
                    ' The supplier is notified only once the request has ended as cancelled or as
                    ' still valid.
                    If CancelInfo.EstatusCancelacion = CLS_ComprobanteInfo.eEstatusCancelacion.Cancelado OrElse CancelInfo.EstatusCancelacion = CLS_ComprobanteInfo.eEstatusCancelacion.Vigente Then
                        Try
                            ' Email priority: the address typed for a single-row answer, then the
                            ' cached address, then the supplier record. Lookup errors are
                            ' swallowed, leaving the email unset.
                            If Rows.Count = 1 AndAlso Not String.IsNullOrWhiteSpace(CorreoProveedor) Then
                                CancelInfo.EmailEmisor = CorreoProveedor
                            ElseIf LoadedEmails.ContainsKey(CancelInfo.RFCEmisor) Then
                                CancelInfo.EmailEmisor = LoadedEmails(CancelInfo.RFCEmisor)
                            Else
                                Dim SupplierInfo As CLS_SupplierInfo = SupplierBAL.GetEntityObjectByRfc(CancelInfo.RFCEmisor)
                                If SupplierInfo IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(SupplierInfo.Email) Then
                                    LoadedEmails.Add(CancelInfo.RFCEmisor, SupplierInfo.Email)
                                    CancelInfo.EmailEmisor = LoadedEmails(CancelInfo.RFCEmisor)
                                End If
                            End If
                        Catch
                        End Try
                        Try
                            ' Appends the configured admin address with a semicolon separator, so
                            ' the admin receives every notification; with no supplier email the
                            ' admin is the sole recipient.
                            If CancelacionConfigInfo IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(CancelacionConfigInfo.GeneralConfig.AdminEmail) Then
                                If Not String.IsNullOrWhiteSpace(CancelInfo.EmailEmisor) Then CancelInfo.EmailEmisor &= ";"
                                CancelInfo.EmailEmisor &= CancelacionConfigInfo.GeneralConfig.AdminEmail
                            End If
                        Catch
                        End Try
                        Try
                            CancelInfo.EmailEmisor = CancelInfo.EmailEmisor
                            Dim MotivoCancelacion As String
                            If Rows.Count = 1 AndAlso Not String.IsNullOrWhiteSpace(Motivo) Then
                                MotivoCancelacion = Motivo
                            Else
                                MotivoCancelacion = If(AceptarCancelacion, "CANCELACIÓN ACEPTADA", "CANCELACIÓN RECHAZADA")
                            End If
                            CancelacionCFDI.NotificarRespuestaAProveedor(CancelInfo, Not AceptarCancelacion, MotivoCancelacion)
                        Catch ex As Exception
                            If Not String.IsNullOrWhiteSpace(MsgEmail) Then MsgEmail &= ", "
                            MsgEmail &= String.Format("No fue posible notificar al proveedor: {0}", ex.Message)
                        End Try
                    End If
                    ' Sends the row, its message and the reloaded status, so the UI can update
                    ' that row in place.
                    Callback.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "UPDATEROW", .Obj = row, .StrValue = MsgEmail, .IntValue = CancelInfo.EstatusCancelacion})
                Catch ex As Exception
                    Callback.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "SETROWMESSAGE", .Obj = row, .StrValue = ex.Message})
                End Try
            Next
            ' The short pause keeps the 100% progress visible before FINISHED is sent.
            Callback.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "PROGRESS", .MssgGral = "Proceso finalizado", .MssgDet = String.Format("Respondidos {0} de {1}", Responded, Rows.Count), .IntValue = 100})
            Thread.Sleep(500)
            Callback.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "FINISHED", .StrValue = String.Format("Proceso finalizado.{0}Respondidos {1} de {2}", vbCrLf, Responded, Rows.Count)})
        Catch ex As Exception
            ' Reached only for failures outside the per-row handler, such as building the filter
            ' or selecting the rows.
            Callback.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "ERROR", .StrValue = String.Format("RespuestaMultiple: {0}", ex.Message)})
        Finally
            Callback.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "HIDELOADING"})
        End Try
    End Sub

#Region "UUID Notificación Correos"
    ''' <summary>
    ''' Switches to the receiver's connection first, then delegates. It returns Nothing only when
    ''' the switch fails, because the one-argument overload swallows its own errors and returns an
    ''' empty string.
    ''' </summary>
    Private Function LoadSupplierEmail(RFCEmisor As String, RfcReceptor As String) As String
        Try
            ChangeConfig99ConnectionByRFC(RfcReceptor)
            Return LoadSupplierEmail(RFCEmisor)
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the supplier's email for the issuer RFC, or an empty string when there is no
    ''' supplier, no email or any error.
    ''' </summary>
    Private Function LoadSupplierEmail(RFCEmisor As String) As String
        Try
            Dim Suppliers As New CLS_SupplierBAL
            Dim Supplier As CLS_SupplierInfo = Suppliers.GetEntityObjectByRfc(RFCEmisor)
            If Supplier IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(Supplier.Email) Then
                Return Supplier.Email
            End If
        Catch
        End Try
        Return String.Empty
    End Function


#End Region

    ''' <summary>
    ''' The process is awaited synchronously, so the form is blocked until the tool exits.
    ''' </summary>
    Private Function EnviarUUIDAuditaNEt(ProjectID As String, UUIDS As String)
        Try
            ' Runs the audit tool only for this data source. Any exception hides the splash and
            ' is shown to the user.
            If CancelacionConfigInfo.GeneralConfig.DataSource = "Auditanet" Then
                SplashDownloadUUID = New LORVAVEX.EVRERA.Controls.CTRL_LoadingSplash(Me, LORVAVEX.EVRERA.Controls.CTRL_LoadingSplash.eLoadingType.CIRCULAR, DevExpress.Utils.HorzAlignment.Center)
                SplashDownloadUUID.Show("Espere un momento", "Procesando...")
                SplashDownloadUUID.Show("Espere un momento", "Descargando Comprobantes.....")
                Dim parameter As String

                ' Arguments are login, password, the fixed mode token, project id and the UUID
                ' text; the UUIDs are not quoted, so a space-separated list arrives as separate
                ' arguments.
                parameter = String.Format("{0} {1} {2} {3} {4}", QuoteArgument(gUsuario.Login), QuoteArgument(gUsuario.Password), "ANED", QuoteArgument(ProjectID), UUIDS)
                EnviarUUID = String.Empty

                Using Process As New Process
                    ' The tool is expected next to the application's own executable.
                    Process.StartInfo.FileName = IO.Path.Combine(Application.StartupPath, "AuditaNET.exe")
                    Process.StartInfo.Arguments = parameter
                    Process.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                    Process.Start()
                    Process.WaitForExit()
                End Using

                SplashDownloadUUID.Show("Espere un momento", "Descarga Finalizada....")
                SplashDownloadUUID.Hide()
            End If
        Catch ex As Exception
            If SplashDownloadUUID IsNot Nothing Then SplashDownloadUUID.Hide()
            MessageBox.Show(String.Format("EnviarUUIDAuditaNEt: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Function

    ''' <summary>
    ''' Quotes one argument following the usual Windows command-line parsing rules. Backslashes
    ''' count only when they precede a quote or the closing quote. For example a\"b becomes
    ''' "a\\\"b", C:\dir\ becomes "C:\dir\\" so the last backslash cannot escape the closing quote,
    ''' and C:\x stays "C:\x". Nothing becomes "".
    ''' </summary>
    Private Shared Function QuoteArgument(value As String) As String
        If value Is Nothing Then value = String.Empty
        Dim sb As New System.Text.StringBuilder("""")
        Dim backslashes As Integer = 0
        For Each c As Char In value
            ' Backslashes are held back until the next character shows whether they need doubling.
            If c = "\"c Then
                backslashes += 1
            ElseIf c = """"c Then
                ' Each pending backslash is doubled and one more escapes the quote itself.
                sb.Append("\"c, backslashes * 2 + 1)
                backslashes = 0
                sb.Append(c)
            Else
                sb.Append("\"c, backslashes)
                backslashes = 0
                sb.Append(c)
            End If
        Next
        ' Trailing backslashes are doubled because the closing quote follows them.
        sb.Append("\"c, backslashes * 2)
        sb.Append(""""c)
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Finally resets the cursor and sets bEnableEvents to True even when loading fails.
    ''' </summary>
    Private Function ActualizarTabla()
        Try
            Me.LabelControlConsulta.Text = "Última consulta: " & GetLastVerify()
            ' For supplier requests, missing document data is completed first: through
            ' CLS_CancelacionCFDI when no data source is configured, or through the form's own
            ' routine for the named source.
            If Me.TipoPendiente = CLS_FacturasCancelacion_Info.eTipoCancelacion.Proveedores Then
                Dim CancelC As New CLS_CancelacionCFDI

                InstanceCancelacionCFDI(CancelC)
                If String.IsNullOrEmpty(CancelacionConfigInfo.GeneralConfig.DataSource) Then
                    CancelC.AutoCompletarInformacionComprobantes()
                Else
                    Me.AutoCompletarInformacionComprobantes(CancelacionConfigInfo.GeneralConfig.DataSource)
                End If

            End If
            ' Clears the dictionary before reloading so no UUIDs survive from the previous query.
            LoadedUUIDsDictionary.Clear()
            Me.FacturasGridControl.DataSource = Me.LoadPendientes(True)
            If Me.FacturasGridControl.DataSource IsNot Nothing Then
                Dim dt As DataTable = TryCast(Me.FacturasGridControl.DataSource, DataTable)
                If dt IsNot Nothing Then
                    For Each r As DataRow In dt.Rows
                        ' The key is the counterpart's RFC: the issuer for client requests and the
                        ' receiver for supplier requests. Each key collects the UUIDs of its rows;
                        ' rows with a null or blank UUID are skipped.
                        Dim dtKey As String = r(CStr(If(TipoPendiente = CLS_FacturasCancelacion_Info.eTipoCancelacion.Clientes, "RFCEmisor".ToUpper, "RFCReceptor".ToUpper))).ToString
                        Dim UUID As String = r("UUID".ToUpper).ToString
                        If Not IsDBNull(r("UUID".ToUpper)) AndAlso Not String.IsNullOrWhiteSpace(CStr(r("UUID".ToUpper))) Then
                            If LoadedUUIDsDictionary.ContainsKey(dtKey) Then
                                LoadedUUIDsDictionary(dtKey).Add(UUID)
                            Else
                                LoadedUUIDsDictionary.Add(dtKey, New List(Of String) From {UUID})
                            End If
                        End If
                    Next
                End If
            End If

            Try
                Dim GridControl As New LORVAVEX.MINETRA.WinForms.Common.Classes.CLS_xtraGridControl
                ' Restores the saved grid layout per form name and request type; a failure leaves
                ' the default layout.
                GridControl.RestoreDevexpressLayout(Me.Name, TipoPendiente, FacturasGridView)
            Catch
            End Try

        Catch ex As Exception
            MessageBox.Show(String.Format("xCNP110111_Load: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Finally
            Me.Cursor = Cursors.Default
            bEnableEvents = True
        End Try
    End Function

    ''' <summary>
    ''' Repeats the login dialog until it succeeds. A login counts only with no error message, a
    ''' browser on the portal's landing address, and the search panel element present in its page.
    ''' </summary>
    Public Sub LoginSat()
        Try
            Dim intento As Integer = 0
            Dim FailedLogin As Boolean = True
            Dim wait As New DevExpress.XtraSplashScreen.SplashScreenManager(Me, GetType(LORVAVEX.MINETRA.WinForms.WaitForm1), True, False)

            Do While FailedLogin
                intento += 1
                Dim _logueado As Boolean = True
                Dim xLogin As New xCNC160010()
                xLogin.Size = New Size(5, 5)
                xLogin.AttemptLogin = intento
                xLogin.ShowDialog()
                If Not String.IsNullOrEmpty(xLogin.ErrorMessage) Then
                    _logueado = False
                ElseIf xLogin.WebBrowserSAT Is Nothing Then
                    _logueado = False
                ElseIf xLogin.WebBrowserSAT IsNot Nothing AndAlso xLogin.WebBrowserSAT.Url.ToString() <> "https://portalcfdi.facturaelectronica.sat.gob.mx/" Then
                    _logueado = False
                ElseIf xLogin.WebBrowserSAT IsNot Nothing AndAlso xLogin.WebBrowserSAT.Document IsNot Nothing AndAlso xLogin.WebBrowserSAT.Document.GetElementById("ctl00_MainContent_UpnlBusqueda") Is Nothing Then
                    _logueado = False
                End If

                ' After the third failed attempt, automatic mode logs and closes the form, while
                ' interactive mode raises the error to the caller.
                If Not _logueado And intento = 3 Then
                    If ProcessAuto = True Then
                        LOG(String.Format("No se pudo iniciar sesión en SAT: {0}", xLogin.ErrorMessage))
                        Me.Close()
                        Exit Sub
                    Else
                        Throw New Exception(String.Format("No se pudo iniciar sesión en SAT: {0}", xLogin.ErrorMessage))
                    End If
                End If
                If _logueado Then
                    FailedLogin = False
                End If
            Loop
            CheckForIllegalCrossThreadCalls = False
            ' Opens a fresh hidden browser on the portal and sets the shared SAT step and link to
            ' the first step, so later processing starts from the beginning.
            Me.SatBrowserHide = New WebBrowser
            Me.SatBrowserHide.ScriptErrorsSuppressed = True
            AuditaNET.Classes.CLS_SATProcess.CurrentStep = AuditaNET.Classes.CLS_SATProcess.SATStep._1
            AuditaNET.Classes.CLS_SATProcess.CurrentLink = "https://portalcfdi.facturaelectronica.sat.gob.mx/"
            Me.SatBrowserHide.Navigate("https://portalcfdi.facturaelectronica.sat.gob.mx/")
            If wait.IsSplashFormVisible Then
                wait.CloseWaitForm()
            End If
        Catch ex As Exception
            ' Automatic mode only logs; interactive mode rethrows with the SAT login prefix.
            If ProcessAuto Then
                LOG("Error loginSat() ")
            Else
                Throw New Exception(String.Format("No se pudo iniciar sesión en SAT: {0}", ex.Message))
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Directory for the files written by LOG.
    ''' </summary>
    Private path As String
    ''' <summary>
    ''' Directory for the files written by BitProcessAutomatic.
    ''' </summary>
    Private BitProcessAuto As String
    ''' <summary>
    ''' Writes only in automatic mode, to a file named after today's date in BitProcessAuto; the
    ''' directory is created when missing.
    ''' </summary>
    Public Sub BitProcessAutomatic(text As String)
        If Me.ProcessAuto Then

            Dim nombreArchBit As String = "{0}\{1}.TXT"
            Dim selectPathBit As String = BitProcessAuto

            Dim fullPathBit As String = String.Format(nombreArchBit, selectPathBit, Date.Now.Date.ToString("yyyy-MM-dd"))
            If Not IO.Directory.Exists(BitProcessAuto) Then
                IO.Directory.CreateDirectory(BitProcessAuto)
            End If
            If Not IO.File.Exists(fullPathBit) Then
                Using sw As IO.StreamWriter = IO.File.CreateText(fullPathBit)
                    ' The first line of a new file has no leading line break; later lines are
                    ' prefixed with one. The timestamp is joined to the text with no separator.
                    sw.WriteLine(Now & text)
                End Using
            Else
                IO.File.AppendAllText(fullPathBit, vbCrLf & Now & text)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same daily-file format as BitProcessAutomatic, but it writes in every mode, into the
    ''' directory held in path.
    ''' </summary>
    Public Sub LOG(text As String)
        Dim nombreArch As String = "{0}\{1}.TXT"
        Dim selectPath As String = path

        Dim fullPath As String = String.Format(nombreArch, selectPath, Date.Now.Date.ToString("yyyy-MM-dd"))
        If Not IO.Directory.Exists(path) Then
            IO.Directory.CreateDirectory(path)
        End If
        If Not IO.File.Exists(fullPath) Then
            Using sw As IO.StreamWriter = IO.File.CreateText(fullPath)
                sw.WriteLine(Now & text)
            End Using
        Else
            IO.File.AppendAllText(fullPath, vbCrLf & Now & text)
        End If

    End Sub

#End Region
End Class
