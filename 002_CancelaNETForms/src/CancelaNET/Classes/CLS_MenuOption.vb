' Maps a menu option key to an action of the cancellation module. PerformOption normalises the
' inherited OptionKeys and dispatches to one handler per key, and each handler reads its arguments
' by position from the inherited ParameterList. Most handlers open a form, either modally or
' through MOD_Funciones.ExecuteUniqueForm, and catch any exception to show it in a message box
' prefixed with the handler name. Handlers that accept a ProjectId call ChangeConfig99Connection
' before building business objects, and the PCANB key runs VerifySelectProject first to load a
' project's global configuration. The CHKAUTO key runs without a dialog: it connects the shared
' ClientStream pipe, forwards progress text through ProgressPercent and SendMessage, and then ends
' the process.
Imports CancelaNET.Forms
Imports System.IO.Pipes
Imports System.Text.RegularExpressions
Imports LORVAVEX.MINETRA.CoreFoundation.Chk_Net.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.CHK_NET.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Facturak
Imports LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Facturak.eFacturasWinForms
Imports LORVAVEX.MINETRA.Satelites.Facturak.EntityObjects
Imports LORVAVEX.MINETRA.WinForms
Imports LORVAVEX.MINETRA.WinForms.Common
Imports LORVAVEX.PROCNASA.BusinessLayer
Imports LORVAVEX.PROCNASA.DataAccess

Namespace Global.CancelaNET.Classes
''' <summary>
''' Menu option whose behaviour is chosen by the key string given to the constructor. Arguments
''' arrive as strings in the inherited ParameterList, and the handlers convert them with CInt,
''' IsNumeric or implicit comparison.
''' </summary>
Public Class CLS_MenuOption
    Inherits BaseMenuOptions

    ''' <summary>
    ''' Pipe shared by ExecuteCHKAUTO, ProgressPercent and SendMessage. Only ExecuteCHKAUTO assigns
    ''' it, so SendMessage works only after that method has created the stream and connected it.
    ''' </summary>
    Private ClientStream As NamedPipeClientStream
    ''' <summary>
    ''' Pipe name passed to NamedPipeClientStream. With only a name given, the client connects to a
    ''' pipe of that name on the local machine, so the listening process must create a server pipe
    ''' with exactly this name.
    ''' </summary>
    Public Const Server As String = "ConnectionServer"

    ''' <summary>
    ''' Keeps the raw key in the base class. Normalisation happens later in PerformOption, so the
    ''' stored key may still hold spaces or lower case.
    ''' </summary>
    Public Sub New(ByVal MenuOptionKeys As String)
        MyBase.New(MenuOptionKeys)
    End Sub

    Public Overrides Sub PerformOption()
        ' Trimming and upper-casing make the match ignore case and surrounding spaces, so " pcan"
        ' runs the same handler as "PCAN". An unknown key falls to Case Else, which shows the
        ' normalised key.
        Select Case MyBase.OptionKeys.Trim.ToUpper
            Case "CHK" : ExecuteCHK()
            Case "CHKAUTO" : ExecuteCHKAUTO()
            Case "MCAN" : PerformOptionMonitorCancelacions()
            Case "PCAN" : PerformOptionCancelacionesPendientes()
            Case "PCAM"
                PerformOptionCancelacionesPendientesUUID()
            Case "PCAMWSC"
                PerformOptionCancelacionesPendientesUUIDWebScrapi()
            Case "PCAMWSCM"
                PerformOptionCancelacionesPendientesUUIDWebScrapiPRUEBA()
            Case "CFGA" : PerformOptionConfiguracionCancelaciones()
            Case "CCPR" : PerformOptionConsultarCancelacionesProveedor()
            Case "ACPT" : PerformOptionAceptarCancelacion()
            Case "RCZR" : PerformOptionRechazarCancelacion()
            Case "VERFORMATO" : PerformOptionVerFormato()
            Case "VERXML" : PerformOptionVerXml()
            Case "VERACUSE" : PerformOptionVerAcuse()
            Case "RESF" : PerformRespuestasForzadas()
            Case "CCFD" : PerformConsultaCfdi()
            Case "TEST" : PerformTest()
            Case "A" : PerformOptionConfiguracionGeneral()
            Case "B" : PerformOptionClasificacionUsuarios()
            Case "C" : PerformOptionCargarComprobantes()
            Case "D" : PerformRespuestaAProveedor()
            Case "E" : PerformCompanyConfig()
            Case "F" : PerformMenuCertificado()
            Case "G" : PerformMenuFolios()
            Case "H" : PerformSeriesFolios()
            Case "I" : PerformDocumentalSupportForm()
            Case "PCANA" : PerformOptionCancelacionesPendientes_WELLARIO()
            Case "WSCP" : PerformOptionCustomWebService()
            Case "REP" : PerformOptionReport()
            Case "CFGAA" : PerformOptionConfiguracionCancelacionesAutomaticas()
            ' VerifySelectProject must run before the handler so that the global project
            ' configuration is set when the form is created. Errors from VerifySelectProject are
            ' rethrown and this line has no Try, so they leave PerformOption. When a project
            ' cannot be found or reached, the process exits before the handler runs.
            Case "PCANB" : Me.VerifySelectProject(Me.ParameterList) : PerformOptionCancelacionesPendientesAutomaticas()
            Case Else
                MessageBox.Show(String.Format("No existe la opción: {0}", MyBase.OptionKeys.Trim.ToUpper), "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Select
    End Sub

    ''' <summary>
    ''' Opens the company-information book in a single-document editor, positioned on the document
    ''' just before the book's ActualFolio.
    ''' </summary>
    Private Sub PerformCompanyConfig()
        Dim bookInfo As New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_BookInfo
        Dim bookBAL As New LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.CLS_Book

        ' A book missing under this name would make bookInfo unusable on the next lines, and
        ' nothing here catches that error.
        bookInfo = bookBAL.GetBook("eFact_CompanyInfo")

        Using docFrm As New LORVAVEX.MINETRA.WinForms.eBook.xEBC110014()
            docFrm.OnlyOneDocument = True
            docFrm.BookId = bookInfo.Id
            ' The editor opens ActualFolio minus one. For example, ActualFolio 8 opens document 7.
            docFrm.DocumentNumber = bookInfo.ActualFolio - 1
            docFrm.ShowDialog()
        End Using
    End Sub

    Private Sub PerformMenuCertificado()
        Dim certFrm As New xFEC230011
        certFrm.ShowDialog()
    End Sub

    Public Sub PerformMenuFolios()
        Dim foliosFrm As New xFEC260010
        foliosFrm.ShowDialog()
    End Sub

    Public Sub PerformSeriesFolios()
        Dim folioFrm As New xFEC240012()
        folioFrm.ShowDialog()
    End Sub

    ''' <summary>
    ''' Expects the UUID as the first parameter. When it is missing, an exception is thrown, caught
    ''' below and shown with the method-name prefix.
    ''' </summary>
    Private Sub PerformDocumentalSupportForm()
        Try
            If Me.ParameterList Is Nothing OrElse Me.ParameterList.Count < 1 Then Throw New Exception("Se esperaba un parámetro (UUID)")
            Dim UUID As String = Me.ParameterList.Item(0)
            Using supportFrm As New Forms.SupportDocumentForm
                supportFrm.UUID = UUID
                supportFrm.ShowDialog()
            End Using
        Catch ex As Exception
            MessageBox.Show(String.Format("PerformDocumentalSupportForm: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the cancellation response form for the type given in parameter 0, using
    ''' ExecuteUniqueForm rather than a direct modal call.
    ''' </summary>
    Private Sub PerformOptionCancelacionesPendientesUUID()
        Try
            If Me.ParameterList IsNot Nothing AndAlso Me.ParameterList.Count > 0 Then
                ' CInt on a non-numeric string throws, and the Catch shows it. A number outside
                ' the two accepted enum values passes this line and is then ignored by the check
                ' below without any message.
                Dim tipoPendiente As CLS_FacturasCancelacion_Info.eTipoCancelacion = CInt(Me.ParameterList.Item(0))
                If tipoPendiente = CLS_FacturasCancelacion_Info.eTipoCancelacion.Facturak OrElse
                        tipoPendiente = CLS_FacturasCancelacion_Info.eTipoCancelacion.ValidaNet Then
                    Dim pendientes As New LORVAVEX.MINETRA.Satelites.Cancelaciones.WinForms.Forms.CancelacionResponseForm
                    pendientes.TipoPendiente = tipoPendiente
                    MOD_Funciones.ExecuteUniqueForm(pendientes)
                End If
            Else
                MessageBox.Show("Falta parámetro: 0 - Facturak, 1 - ValidaNet", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex As Exception
            MessageBox.Show(String.Format("PerformOptionCancelacionesPendientes: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Behaviour depends on the parameter count. One parameter opens the pending-cancellations form
    ''' for that type. Two parameters run the form modally in automatic mode, but only when both are
    ''' 1. Any other combination does nothing.
    ''' </summary>
    Private Sub PerformOptionCancelacionesPendientesUUIDWebScrapi()
        Try
            If Me.ParameterList IsNot Nothing AndAlso Me.ParameterList.Count > 0 Then
                Dim tipoPendiente As CLS_FacturasCancelacion_Info.eTipoCancelacion = CInt(Me.ParameterList.Item(0))
                ' The two If blocks are exclusive because they test different counts. Three or
                ' more parameters match neither block and no form is opened.
                If Me.ParameterList.Count = 1 Then
                    If tipoPendiente = CLS_FacturasCancelacion_Info.eTipoCancelacion.Facturak OrElse
                           tipoPendiente = CLS_FacturasCancelacion_Info.eTipoCancelacion.ValidaNet Then
                        Dim pendientes As New Forms.PendingCancellationsForm
                        pendientes.TipoPendiente = tipoPendiente
                        MOD_Funciones.ExecuteUniqueForm(pendientes)
                    End If
                End If
                If Me.ParameterList.Count = 2 Then
                    ' The string parameters are compared with the number 1 through implicit
                    ' conversion, so "1" and "01" both match. In this branch the type value is not
                    ' checked against the enum, only required to be 1.
                    If Me.ParameterList(0) = 1 And Me.ParameterList(1) = 1 Then
                        Dim pendientes As New Forms.PendingCancellationsForm
                        pendientes.TipoPendiente = tipoPendiente
                        pendientes.ProcessAuto = True
                        pendientes.ExecuteClic = True
                        pendientes.ShowDialog()
                    End If
                End If
            Else
                MessageBox.Show("Falta parámetro: 0 - Facturak, 1 - ValidaNet", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex As Exception
            MessageBox.Show(String.Format("PerformOptionCancelacionesPendientes: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the pending-cancellations form as a near-invisible modal job. Parameter 1 is handed to
    ''' the form's own ChangeConfig99Connection, and parameter 2 selects the automatic flag.
    ''' Parameters 1 and 2 are read without checking the count, so fewer than three parameters raise
    ''' an index error that the Catch reports.
    ''' </summary>
    Private Sub PerformOptionCancelacionesPendientesUUIDWebScrapiPRUEBA()
        Try
            If Me.ParameterList IsNot Nothing AndAlso Me.ParameterList.Count > 0 Then
                Dim tipoPendiente As CLS_FacturasCancelacion_Info.eTipoCancelacion = CInt(Me.ParameterList.Item(0))
                If tipoPendiente = CLS_FacturasCancelacion_Info.eTipoCancelacion.Facturak OrElse
                        tipoPendiente = CLS_FacturasCancelacion_Info.eTipoCancelacion.ValidaNet Then
                    Dim pendientes As New Forms.PendingCancellationsForm
                    pendientes.ChangeConfig99Connection(Me.ParameterList(1))
                    ' "1" turns automatic processing on and "0" turns it off. Any other value
                    ' leaves the form's default unchanged.
                    If Me.ParameterList(2) = 1 Then
                        pendientes.ProcessAuto = True
                    ElseIf Me.ParameterList(2) = 0 Then
                        pendientes.ProcessAuto = False
                    End If
                    pendientes.isWSC = True
                    ' Shrinking the form to one pixel and removing its border keeps the modal run
                    ' almost invisible, while ShowDialog still blocks until the form closes
                    ' itself.
                    pendientes.Size = New Size(1, 1)
                    pendientes.FormBorderStyle = FormBorderStyle.None
                    pendientes.ShowDialog()
                End If
            Else
                MessageBox.Show("Falta parámetro: 0 - Facturak, 1 - ValidaNet", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex As Exception
            MessageBox.Show(String.Format("PerformOptionCancelacionesPendientes: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub


    ''' <summary>
    ''' Interactive table-structure check. It asks for confirmation, shows a progress window bound
    ''' to the checker's ProgressTable, and runs the check on the calling thread.
    ''' </summary>
    Private Sub ExecuteCHK()
        Dim progressFrm As xFrmProgress = Nothing
        Try
            If MessageBox.Show("Con este proceso verificará la estructura de las tablas que usa el módulo de CancelaNET. El proceso puede tardar un par de minutos. ¿Confirma que desea ejecutar el proceso de verificación de tablas?", "Pregunta", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                Dim bussChk As New LORVAVEX.MINETRA.Satelites.CancelaNET.BusinessLayer.CLS_Cancelacion_CHK
                bussChk.ApplicationPath = Application.StartupPath
                ' The progress form is created only after the checker exists, because it reads the
                ' checker's ProgressTable.
                progressFrm = New xFrmProgress(bussChk.ProgressTable)
                progressFrm.Show()
                bussChk.ExecuteAssemblyBookStructure()
                MessageBox.Show("Proceso de verificación terminado correctamente.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex As Exception
            MessageBox.Show(String.Format("ExecuteCHK: {0}", ex.Message))
        Finally
            ' The Finally block disposes the progress window on both success and failure. The
            ' Nothing test covers the case where the user answered No or the error came before the
            ' window was created.
            If progressFrm IsNot Nothing Then progressFrm.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Same structure check as CHK, but reported to another process through the named pipe instead
    ''' of dialogs. The Finally block ends the process with exit code 0 whether the check succeeded
    ''' or failed, so the listener must read the "[ERROR]" text to detect failure.
    ''' </summary>
    Private Sub ExecuteCHKAUTO()
        Try
            ' The stream is stored in the field so that the ProgressPercent handler and
            ' SendMessage can write to it later.
            ClientStream = New NamedPipeClientStream(Server)
            Dim bussChk As New LORVAVEX.MINETRA.Satelites.CancelaNET.BusinessLayer.CLS_Cancelacion_CHK
            ' Connect blocks with no timeout until a server pipe named by Server accepts the
            ' connection, so the listening process must already be waiting.
            ClientStream.Connect()
            bussChk.ApplicationPath = Application.StartupPath
            ' The handler is attached before ExecuteAssemblyBookStructure starts, so every
            ' progress event raised during the check is forwarded to the pipe.
            AddHandler bussChk.ProgressPercent, AddressOf ProgressPercent
            bussChk.ExecuteAssemblyBookStructure()
        Catch ex As Exception
            ' Errors are sent as "[ERROR]:" followed by the message text. For example, a timeout
            ' message becomes "[ERROR]:Timeout expired" on the pipe.
            SendMessage(String.Format("[ERROR]:{0}", ex.Message))
        Finally
            Environment.Exit(0)
        End Try
    End Sub

    ''' <summary>
    ''' Forwards a progress event as text. A value of 45 is sent as "[PROGRESS]45".
    ''' </summary>
    Private Sub ProgressPercent(percent As Short)
        SendMessage("[PROGRESS]" & percent.ToString)
    End Sub

    ''' <summary>
    ''' Writes the message as ASCII bytes, so characters outside ASCII, such as accented letters in
    ''' an exception message, arrive as '?'. No separator or length prefix is written, so the reader
    ''' receives consecutive messages as one byte stream and must split them itself, for example on
    ''' the "[" markers.
    ''' </summary>
    Private Sub SendMessage(Message As String)
        Dim _Message As Byte() = System.Text.Encoding.ASCII.GetBytes(Message)
        ClientStream.Write(_Message, 0, _Message.Length)
    End Sub

    ''' <summary>
    ''' Opens the cancellation response form in monitor mode. The optional parameter 0 chooses a
    ''' project and decides whether the form runs automatically.
    ''' </summary>
    Private Sub PerformOptionMonitorCancelacions()
        Try
            Dim runAndClose As Boolean = False
            If Me.ParameterList IsNot Nothing AndAlso Me.ParameterList.Count > 0 Then
                ' Parameter 0 is compared with 0 through implicit numeric conversion. For "3",
                ' ChangeConfig99Connection receives "3" and its Boolean result becomes
                ' runAndClose. For "0" or a negative value, no project change is made and
                ' runAndClose is True. With no parameters, runAndClose stays False.
                runAndClose = If(Me.ParameterList.Item(0) > 0, MOD_Funciones.ChangeConfig99Connection(Me.ParameterList.Item(0)), True)
            End If
            MOD_Funciones.ExecuteUniqueForm(New LORVAVEX.MINETRA.Satelites.Cancelaciones.WinForms.Forms.CancelacionResponseForm With {.IsAutomatic = runAndClose})
        Catch ex As Exception
            MessageBox.Show(String.Format("PerformOptionMonitorCancelacions: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the cancellation monitor form for the type in parameter 0, through ExecuteUniqueForm.
    ''' </summary>
    Private Sub PerformOptionCancelacionesPendientes()
        Try
            If Me.ParameterList IsNot Nothing AndAlso Me.ParameterList.Count > 0 Then
                Dim tipoPendiente As CLS_FacturasCancelacion_Info.eTipoCancelacion = CInt(Me.ParameterList.Item(0))
                If tipoPendiente = CLS_FacturasCancelacion_Info.eTipoCancelacion.Facturak OrElse
                        tipoPendiente = CLS_FacturasCancelacion_Info.eTipoCancelacion.ValidaNet Then
                    Dim pendientes As New Forms.CancelacionMonitorForm With {.TipoPendiente = tipoPendiente}
                    MOD_Funciones.ExecuteUniqueForm(pendientes)
                End If
            Else
                MessageBox.Show("Falta parámetro: 0 - Facturak, 1 - ValidaNet", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex As Exception
            MessageBox.Show(String.Format("PerformOptionCancelacionesPendientes: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the response form for the type in parameter 0. The form starts automatically only when
    ''' parameter 1 equals AUTOSTART, compared without regard to case.
    ''' </summary>
    Private Sub PerformOptionCancelacionesPendientesAutomaticas()
        Try
            If Me.ParameterList IsNot Nothing AndAlso Me.ParameterList.Count > 0 Then
                Dim tipoPendiente As CLS_FacturasCancelacion_Info.eTipoCancelacion = CInt(Me.ParameterList.Item(0))
                Dim isAutomatic As Boolean = False
                ' The count check comes first so that a single parameter never indexes item 1. For
                ' example, "0 autostart" sets isAutomatic, and "0" leaves it False.
                If Me.ParameterList.Count > 1 AndAlso Me.ParameterList(1).ToUpper = "AUTOSTART" Then
                    isAutomatic = True
                End If
                If tipoPendiente = CLS_FacturasCancelacion_Info.eTipoCancelacion.Facturak OrElse
                        tipoPendiente = CLS_FacturasCancelacion_Info.eTipoCancelacion.ValidaNet Then
                    Dim pendientes As New LORVAVEX.MINETRA.Satelites.Cancelaciones.WinForms.Forms.CancelacionResponseForm With {.TipoPendiente = tipoPendiente, .IsAutomatic = isAutomatic}
                    MOD_Funciones.ExecuteUniqueForm(pendientes)
                End If
            Else
                MessageBox.Show("Falta parámetro: 0 - Facturak, 1 - ValidaNet", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex As Exception
            MessageBox.Show(String.Format("PerformOptionCancelacionesPendientes: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub PerformOptionConfiguracionCancelaciones()
        Try
            Dim configFrm As New LORVAVEX.MINETRA.Satelites.Cancelaciones.WinForms.Forms.CancelacionCfdiForm
            configFrm.ShowDialog()
        Catch ex As Exception
            MessageBox.Show(String.Format("PerformOptionConfiguracionCancelaciones: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub PerformOptionConfiguracionCancelacionesAutomaticas()
        Try
            Dim configFrm As New Forms.xCNC100110
            configFrm.ShowDialog()
        Catch ex As Exception
            MessageBox.Show(String.Format("PerformOptionConfiguracionCancelaciones: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Queries pending responses to suppliers for the project given in parameter 0. The parameter
    ''' is checked for presence and for being numeric before anything else runs.
    ''' </summary>
    Private Sub PerformOptionConsultarCancelacionesProveedor()
        Try
            If Me.ParameterList Is Nothing OrElse Me.ParameterList.Count <= 0 Then
                MessageBox.Show("No se recibieron los parámetros necesarios: ProjectId", "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Else
                If Not IsNumeric(Me.ParameterList.Item(0)) Then
                    MessageBox.Show("Se esperaba un valor numérico como parámetro: ProjectId", "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Else
                    ' Only a positive ProjectId is passed to ChangeConfig99Connection. A value of
                    ' 0 or less keeps whatever connection is already configured.
                    If CInt(Me.ParameterList.Item(0)) > 0 Then
                        ChangeConfig99Connection(Me.ParameterList.Item(0))
                    End If
                    ' The business object needs both collaborators set through the initializer
                    ' before its query method is called.
                    Dim bussCancel As New CLS_CancelacionCFDI With
                            {
                                .InvoiceFunctions = New CLS_Invoices,
                                .Interface2Guardata = New CLS_Interface2Guardata
                            }
                    bussCancel.ConsultarRespuestasPendientesAProveedores(New List(Of String), True)
                End If
            End If
        Catch ex As Exception
            MessageBox.Show(String.Format("PerformOptionConsultarCancelacionesProveedor: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Accepts a pending cancellation request. Parameter 0 is the UUID and parameter 1 is the
    ''' ProjectId. The request must pass every check in turn: the ProjectId is numeric, the document
    ''' is found, the issuer RFC is present, the status is Respuesta_pendiente_de_firma, and the
    ''' user confirms. Only then is AceptarCancelacion called.
    ''' </summary>
    Private Sub PerformOptionAceptarCancelacion()
        Try
            ' At least two parameters are required, because the ProjectId is read from item 1.
            If Me.ParameterList Is Nothing OrElse Me.ParameterList.Count <= 1 Then
                MessageBox.Show("No se recibieron los parámetros necesarios: UUID, ProjectId", "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Else
                If Not IsNumeric(Me.ParameterList.Item(1)) Then
                    MessageBox.Show("Se esperaba un valor numérico como parámetro: ProjectId", "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Else
                    ' The project connection is changed before GetCancelacionInfo runs, so the
                    ' UUID lookup uses the selected project.
                    If CInt(Me.ParameterList.Item(1)) > 0 Then
                        ChangeConfig99Connection(Me.ParameterList.Item(1))
                    End If
                    Dim bussCanCF As New CLS_FacturasCancelacion_BAL
                    Dim cancelacionInfo As CLS_FacturasCancelacion_Info = bussCanCF.GetCancelacionInfo(Me.ParameterList.Item(0))
                    If cancelacionInfo Is Nothing Then
                        MessageBox.Show(String.Format("No se encontró el comprobante: {0}", Me.ParameterList.Item(0)), "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Else
                        ' A record with a blank issuer RFC is treated as incomplete, and no
                        ' response is sent for it.
                        If String.IsNullOrWhiteSpace(cancelacionInfo.RFCEmisor) Then
                            MessageBox.Show("No se puede responder la solicitud. No se puedo obtener el resto de la información del comprobante.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Else
                            ' Only a document waiting for a signed response can be answered. Any
                            ' other status stops the method with a message.
                            If cancelacionInfo.EstatusCancelacion <> CLS_ComprobanteInfo.eEstatusCancelacion.Respuesta_pendiente_de_firma Then
                                MessageBox.Show("No se puede responder la solicitud. El comprobante no se encuentra en proceso de cancelación.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            Else
                                If MessageBox.Show(String.Format("ACEPTAR la cancelación del comprobante Serie: {0} Folio: {1}", cancelacionInfo.FolioSerie, cancelacionInfo.FolioNumber), "ACEPTACIÓN CANCELACIÓN", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                                    Dim bussCancel As New CLS_CancelacionCFDI With
                                        {
                                            .InvoiceFunctions = New CLS_Invoices,
                                            .Interface2Guardata = New CLS_Interface2Guardata
                                        }
                                    ' The second argument is passed as an empty string.
                                    bussCancel.AceptarCancelacion(Me.ParameterList.Item(0), "")
                                    MessageBox.Show("Respuesta enviada correctamente.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            MessageBox.Show(String.Format("PerformOptionAceptarCancelacion: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Mirror of PerformOptionAceptarCancelacion with the same parameter order, lookups and checks,
    ''' ending in RechazarCancelacion instead. A change to the validation chain here probably
    ''' belongs in both methods.
    ''' </summary>
    Private Sub PerformOptionRechazarCancelacion()
        Try
            If Me.ParameterList Is Nothing OrElse Me.ParameterList.Count <= 1 Then
                MessageBox.Show("No se recibieron los parámetros necesarios: UUID, ProjectId", "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Else
                If Not IsNumeric(Me.ParameterList.Item(1)) Then
                    MessageBox.Show("Se esperaba un valor numérico como parámetro: ProjectId", "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Else
                    ' As in the accept path, a ProjectId of 0 or less keeps the current
                    ' connection.
                    If CInt(Me.ParameterList.Item(1)) > 0 Then
                        ChangeConfig99Connection(Me.ParameterList.Item(1))
                    End If
                    Dim bussCanCF As New CLS_FacturasCancelacion_BAL
                    Dim cancelacionInfo As CLS_FacturasCancelacion_Info = bussCanCF.GetCancelacionInfo(Me.ParameterList.Item(0))
                    If cancelacionInfo Is Nothing Then
                        MessageBox.Show(String.Format("No se encontró el comprobante: {0}", Me.ParameterList.Item(0)), "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Else
                        If String.IsNullOrWhiteSpace(cancelacionInfo.RFCEmisor) Then
                            MessageBox.Show("No se puede responder la solicitud. No se puedo obtener el resto de la información del comprobante.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Else
                            If cancelacionInfo.EstatusCancelacion <> CLS_ComprobanteInfo.eEstatusCancelacion.Respuesta_pendiente_de_firma Then
                                MessageBox.Show("No se puede responder la solicitud. El comprobante no se encuentra en proceso de cancelación.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            Else
                                If MessageBox.Show(String.Format("RECHAZAR la cancelación del comprobante Serie: {0} Folio: {1}", cancelacionInfo.FolioSerie, cancelacionInfo.FolioNumber), "RECHAZO CANCELACIÓN", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                                    Dim bussCancel As New CLS_CancelacionCFDI With
                                        {
                                            .InvoiceFunctions = New CLS_Invoices,
                                            .Interface2Guardata = New CLS_Interface2Guardata
                                        }
                                    bussCancel.RechazarCancelacion(Me.ParameterList.Item(0), "")
                                    MessageBox.Show("Respuesta enviada correctamente.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            MessageBox.Show(String.Format("PerformOptionRechazarCancelacion: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Parameter 0 is a book map written as "module,bookId|module,bookId". For example, "1,20|2,35"
    ''' becomes {1→20, 2→35}. The map and parameters 1 to 4 are passed in order to
    ''' MOD_Funciones.VerFormato.
    ''' </summary>
    Private Sub PerformOptionVerFormato()
        Try
            If Me.ParameterList IsNot Nothing AndAlso
                    Me.ParameterList.Count >= 5 Then
                Dim bookconfigdictionary As New Dictionary(Of MOD_Funciones.eCFDModules, Integer)
                ' RemoveEmptyEntries drops empty pieces, so a trailing or doubled "|" adds no
                ' entry.
                Dim bookConfigArray As String() = Me.ParameterList.Item(0).Trim.Split(New String() {"|"}, StringSplitOptions.RemoveEmptyEntries)
                For Each itm As String In bookConfigArray
                    Dim itmArray = itm.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)
                    ' A piece without a comma, such as "7", is skipped instead of failing.
                    If itmArray.Length < 2 Then Continue For
                    ' Both parts are converted implicitly to the enum key and to Integer. A
                    ' non-numeric part, or a module repeated in the map, makes this line throw,
                    ' and the error is shown by the Catch.
                    bookconfigdictionary.Add(itmArray(0), itmArray(1))
                Next
                ' Parameters 1 to 4 are passed through unparsed, in the order the receiving method
                ' expects.
                MOD_Funciones.VerFormato(bookconfigdictionary, Me.ParameterList.Item(1), Me.ParameterList.Item(2), Me.ParameterList.Item(3), Me.ParameterList.Item(4))
            Else
                MessageBox.Show("No se cargaron los parámetros correctos. VERFORMATO [ProjectId] [UUID] [BookId] [Module] [FindOnAllModules]", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex As Exception
            MessageBox.Show(String.Format("PerformOptionVerFormato: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Same parameter layout and map parsing as PerformOptionVerFormato, but the result is passed
    ''' to MOD_Funciones.VerXml.
    ''' </summary>
    Private Sub PerformOptionVerXml()
        Try
            If Me.ParameterList IsNot Nothing AndAlso
                    Me.ParameterList.Count >= 5 Then
                Dim bookconfigdictionary As New Dictionary(Of MOD_Funciones.eCFDModules, Integer)
                Dim bookConfigArray As String() = Me.ParameterList.Item(0).Trim.Split(New String() {"|"}, StringSplitOptions.RemoveEmptyEntries)
                For Each itm As String In bookConfigArray
                    Dim itmArray = itm.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)
                    If itmArray.Length < 2 Then Continue For
                    bookconfigdictionary.Add(itmArray(0), itmArray(1))
                Next
                MOD_Funciones.VerXml(bookconfigdictionary, Me.ParameterList.Item(1), Me.ParameterList.Item(2), Me.ParameterList.Item(3), Me.ParameterList.Item(4))
            Else
                MessageBox.Show("No se cargaron los parámetros correctos. VERFORMATO [ProjectId] [UUID] [BookId] [Module] [FindOnAllModules]", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex As Exception
            MessageBox.Show(String.Format("PerformOptionVerXml: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Same parameter layout and map parsing as PerformOptionVerFormato, but the result is passed
    ''' to MOD_Funciones.VerAcuseCancelado.
    ''' </summary>
    Private Sub PerformOptionVerAcuse()
        Try
            If Me.ParameterList IsNot Nothing AndAlso
                    Me.ParameterList.Count >= 5 Then
                Dim bookconfigdictionary As New Dictionary(Of MOD_Funciones.eCFDModules, Integer)
                Dim bookConfigArray As String() = Me.ParameterList.Item(0).Trim.Split(New String() {"|"}, StringSplitOptions.RemoveEmptyEntries)
                For Each itm As String In bookConfigArray
                    Dim itmArray = itm.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)
                    If itmArray.Length < 2 Then Continue For
                    bookconfigdictionary.Add(itmArray(0), itmArray(1))
                Next
                MOD_Funciones.VerAcuseCancelado(bookconfigdictionary, Me.ParameterList.Item(1), Me.ParameterList.Item(2), Me.ParameterList.Item(3), Me.ParameterList.Item(4))
            Else
                MessageBox.Show("No se cargaron los parámetros correctos. VERFORMATO [ProjectId] [UUID] [BookId] [Module] [FindOnAllModules]", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex As Exception
            MessageBox.Show(String.Format("PerformOptionVerAcuse: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub PerformOptionClasificacionUsuarios()
        Try
            Dim classFrm As New Forms.xCNC130010
            classFrm.ShowDialog()
        Catch ex As Exception
            MessageBox.Show(String.Format("PerformOptionClasificacionUsuarios: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
    Private Sub PerformOptionConfiguracionGeneral()
        Try
            Dim configFrm As New Forms.xCNC140010
            configFrm.ShowDialog()
        Catch ex As Exception
            MessageBox.Show(String.Format("PerformOptionConfiguracionGeneral: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as PerformOptionCancelacionesPendientes, but it opens the response form instead of
    ''' the monitor form.
    ''' </summary>
    Private Sub PerformOptionCancelacionesPendientes_WELLARIO()
        Try
            If Me.ParameterList IsNot Nothing AndAlso Me.ParameterList.Count > 0 Then
                Dim tipoPendiente As CLS_FacturasCancelacion_Info.eTipoCancelacion = CInt(Me.ParameterList.Item(0))
                If tipoPendiente = CLS_FacturasCancelacion_Info.eTipoCancelacion.Facturak OrElse
                        tipoPendiente = CLS_FacturasCancelacion_Info.eTipoCancelacion.ValidaNet Then
                    Dim pendientes As New LORVAVEX.MINETRA.Satelites.Cancelaciones.WinForms.Forms.CancelacionResponseForm With {.TipoPendiente = tipoPendiente}
                    MOD_Funciones.ExecuteUniqueForm(pendientes)
                End If
            Else
                MessageBox.Show("Falta parámetro: 0 - Facturak, 1 - ValidaNet", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex As Exception
            MessageBox.Show(String.Format("PerformOptionCancelacionesPendientes_WELLARIO: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub PerformOptionCustomWebService()
        Try
            Dim customws As New Forms.xCNC150010
            customws.ShowDialog()
        Catch ex As Exception
            MessageBox.Show(String.Format("PerformOptionCustomWebService: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike most form openers here, this one wraps the form in Using, so the form is disposed
    ''' when the dialog closes or fails.
    ''' </summary>
    Private Sub PerformOptionCargarComprobantes()
        Try
            Using loadFrm As New Forms.CancelarComprobantesForm
                loadFrm.ShowDialog()
            End Using
        Catch ex As Exception
            MessageBox.Show(String.Format("PerformOptionCargarComprobantes: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Parameter 0 must be an integer document type. Integer.Parse throws on text such as "abc",
    ''' and the Catch reports it.
    ''' </summary>
    Private Sub PerformOptionReport()
        Try
            If Me.ParameterList IsNot Nothing AndAlso Me.ParameterList.Count > 0 Then
                Using reportFrm As New Forms.CancellationReportForm()
                    reportFrm._TipoComprobante = Integer.Parse(Me.ParameterList.Item(0))
                    reportFrm.ShowDialog()
                End Using
            Else
                MessageBox.Show("Falta parámetro [TipoComprobante].", "Informacion", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex As Exception
            MessageBox.Show(String.Format("PerformOptionReport: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub PerformRespuestasForzadas()
        Try
            Using RespFzdas As New Forms.xCNP130010
                RespFzdas.ShowDialog()
            End Using
        Catch ex As Exception
            MessageBox.Show(String.Format("PerformRespuestasForzadas: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    Private Sub PerformTest()
        Try
            Dim configFrm As New Forms.CancelledInvoiceAcksForm
            configFrm.ShowDialog()
        Catch ex As Exception
            MessageBox.Show(String.Format("PerformOptionConfiguracionCancelaciones: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Queries the status of a document from its issuer RFC, receiver RFC, total and UUID, given in
    ''' that order as parameters 0 to 3. The result is shown in a single message box.
    ''' </summary>
    Public Sub PerformConsultaCfdi()
        Try
            If Me.ParameterList Is Nothing OrElse Me.ParameterList.Count < 4 Then
                MessageBox.Show("Parámetros requeridos: [RfcEmisor] [RfcReceptor] [Total] [UUID]", "Información", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                Exit Sub
            End If

            ' Only the total is validated. The other three parameters are passed through as
            ' received.
            If Not IsNumeric(Me.ParameterList.Item(2)) Then
                MessageBox.Show("El parametro [Total] no es válido.")
                Exit Sub
            End If

            ' A wait form owned by ParentForm is shown while the status call runs. The Using block
            ' disposes the manager even when GetCfdiStatus throws.
            Using ssm As New DevExpress.XtraSplashScreen.SplashScreenManager(Me.ParentForm, GetType(WaitForm1), False, False)
                ssm.ShowWaitForm()
                ssm.SetWaitFormCaption("Espere un momento...")
                ssm.SetWaitFormDescription("Consultando estatus de comprobante")

                Dim cfdiStatus As CLS_CfdiStatusInfo = CLS_ComprobanteBAL.GetCfdiStatus(Me.ParameterList.Item(0), Me.ParameterList.Item(1), Me.ParameterList.Item(2), Me.ParameterList.Item(3))
                ' The wait form is closed before any message box opens, so it does not stay on
                ' screen over the result.
                ssm.CloseWaitForm()

                If cfdiStatus Is Nothing Then
                    MessageBox.Show("No fue posible obtener un estatus.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)

                Else
                    With cfdiStatus
                        MessageBox.Show($"RfcEmisor: {.RfcEmisor}{vbNewLine}RfcReceptor: {.RfcReceptor}{vbNewLine}Total: {.Total}{vbNewLine}UUID: {.UUID}{vbNewLine}CodigoEstatus: {.CodigoEstatus}{vbNewLine}Estado: {.Estado}{vbNewLine}EsCancelable: {.EsCancelable}{vbNewLine}EstatusCancelacion: {.EstatusCancelacion}", "Estatus CFDI", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End With
                End If
            End Using

        Catch ex As Exception
            MessageBox.Show(String.Format("ConsultaCfdi: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Sends a test supplier-response notification to an address typed by the user. The other
    ''' fields are filled with fixed values.
    ''' </summary>
    Private Sub PerformRespuestaAProveedor()
        Try
            Dim canceladoFE As New CLS_FacturasCancelacion_Info With
                {
                    .EmailEmisor = InputBox(String.Empty, "Notificación de prueba"),
                    .UUID = "XXXXXXXX-XXXX-XXXX-XXXX-XXXXXXXXXXXX",
                    .RFCEmisor = "",
                    .RFCReceptor = "XXXXXXXXXXXXX",
                    .FechaEmision = Now,
                    .Total = Nothing,
                    .FechaCancelacion = .FechaEmision
                }
            If String.IsNullOrWhiteSpace(canceladoFE.EmailEmisor) Then Exit Sub
            ' Built without the collaborators set by the other handlers. Only
            ' NotificarRespuestaAProveedor is called on this instance.
            Dim bussCancelacion As New CLS_CancelacionCFDI
            bussCancelacion.NotificarRespuestaAProveedor(canceladoFE, False, "Prueba de respuesta de cancelación")
            MessageBox.Show("Proceso finalizado.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)

        Catch ex As Exception
            MessageBox.Show(String.Format("PerformRespuestaAProveedor: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the global project configuration from a "[ProjectId=n]" parameter. The project is
    ''' looked up in the local project list first, with the license service proxy as fallback. The
    ''' method then builds the connection strings and checks the system database. If no such
    ''' parameter exists, nothing changes. If the project cannot be found or reached, the process
    ''' ends.
    ''' </summary>
    Private Sub VerifySelectProject(paramList As List(Of String))
        Try
            If paramList IsNot Nothing AndAlso paramList.Count > 0 Then
                ' Find returns the first entry that contains the marker. The marker can be
                ' anywhere in the list, not only in a fixed position.
                Dim projectText As String = paramList.Find(Function(x) x.Contains("[ProjectId="))
                If Not String.IsNullOrEmpty(projectText) Then
                    ' The first run of digits in the entry is taken. "[ProjectId=012]" gives 12,
                    ' and "[ProjectId=-3]" gives 3 because the minus sign is not matched. An entry
                    ' with no digits makes CInt fail, and the error is rethrown below.
                    Dim projectId As Integer = CInt(Regex.Match(projectText, "\d+").Value)
                    If projectId > 0 Then
                        Dim proxy As New CLS_LicenseServiceProxy
                        ' The proxy is activated before either lookup, because it may be needed as
                        ' the fallback source.
                        proxy.LicenseServiceActive()

                        Dim project As CLS_ProjectInfo = Nothing
                        Dim bussProject As New CLS_Project()
                        project = bussProject.GetProjectFromSys(projectId)
                        ' The local project list takes precedence. The proxy is asked only when
                        ' the local lookup returns Nothing.
                        If project Is Nothing Then
                            project = proxy.GetProject(projectId)
                        End If

                        If project Is Nothing Then
                            MessageBox.Show(String.Format("No fue posible encontrar al proyecto [{0}] especificado en el Projects.sys", projectId))
                            ' Exit code 0 is used even here, so a calling process cannot
                            ' distinguish this failure by exit code.
                            Environment.Exit(0)
                        End If

                        With LORVAVEX.PROCNASA.[GLOBAL].CONFIG
                            .ProjectName = project.ConfigurationName
                            .LicenseSerial = project.LicenseSerial
                            .LicenseObjectId = project.LicenseObjectId
                            .ProjectCode = project.Id

                            ' Each connection string comes from its own server, user, password and
                            ' database fields in the project record.
                            .SystemConnectionString = SqlHelper.BuildSQLConnectionString(project.EbookServer, project.EbookUser, project.EbookPassword, project.EbookDatabase)
                            .EstuderConnectionString = SqlHelper.BuildSQLConnectionString(project.EstuderServer, project.EstuderUser, project.EstuderPassword, project.EstuderDatabase)
                            .PassConnectionString = SqlHelper.BuildSQLConnectionString(project.PasswordServer, project.PasswordUser, project.PasswordPassword, project.PasswordDatabase)
                            ' The CONN_STRING_* names are aliases for the same values. The system
                            ' alias takes the Estuder string and the book alias takes the system
                            ' string, so code that reads either name sees the same project.
                            .CONN_STRING_SIST = .EstuderConnectionString
                            .CONN_STRING_PASS = .PassConnectionString
                            .CONN_STRING_BOOK = .SystemConnectionString
                        End With
                        ' Only the system connection is tested. A failure here shows a message and
                        ' ends the process.
                        If Not SqlHelper.VerifyDatabaseConnection(LORVAVEX.PROCNASA.[GLOBAL].CONFIG.SystemConnectionString) Then
                            MessageBox.Show(String.Format("No fue posible contectarse al proyecto especificado: {0}", projectId))
                            Environment.Exit(0)
                        End If

                    End If
                End If
            End If
        Catch ex As Exception
            ' The error is wrapped with the method name and rethrown instead of shown.
            ' PerformOption calls this method without a Try, so the caller of PerformOption must
            ' handle it.
            Throw New Exception(String.Format("VerifySelectProject: {0}", ex.Message))
        End Try
    End Sub


End Class
End Namespace
