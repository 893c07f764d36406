' Runs one command-line option for downloading cancellation receipts. ExecuteOption sends the
' space-separated args to Login, which sets the working directory, loads the shared
' [GLOBAL].CONFIG on first use, checks the database and user, and splits out the option key and
' its extra parameters. VerifySelectProject may then point every connection string at a project
' named by a "[ProjectId=" parameter. The chosen option runs on a separate STA thread through
' RunProcess. The worker reports failure only through the shared ErrorMessage field, which
' RunProcess reads after Join. Every outcome becomes a pipe-delimited string that
' GetResponseFromString turns into a Response carrying a one-row DataSet as XML.
Imports LORVAVEX.MINETRA.CoreFoundation.Conta.EntityObjects
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK
Imports System.IO
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects
Imports System.Text.RegularExpressions
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
Imports System.Data.SqlClient
Imports System.IO.Compression
Imports System.Threading
Imports LORVAVEX.MINETRA.eFacturas.BusinessLayer
Imports LORVAVEX.MINETRA.eFacturas.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.CancelaNET.Classes

Public Class CLS_Execute
    ''' <summary>
    ''' Set by Login from the third argument and used to pick the branch in ExecuteOption.
    ''' </summary>
    Private OptionKey As String
    ''' <summary>
    ''' Holds the arguments after the option key and stays Nothing when there are none.
    ''' VerifySelectProject removes the project marker from it before the worker gets the list.
    ''' </summary>
    Private ParameterList As List(Of String)
    ''' <summary>
    ''' Shared across instances and threads. It holds Login's result, and the worker thread writes
    ''' its failure here so RunProcess can rethrow it after Join.
    ''' </summary>
    Public Shared ErrorMessage As String

    ''' <summary>
    ''' Timestamped log text, appended to by the connection check, the progress handlers and
    ''' SetMessage.
    ''' </summary>
    Private Shared MessageProgress As String
    Private Shared FileNameLog As String

    ''' <summary>
    ''' Catches every exception and turns its message into a failed response, so the caller always
    ''' gets a Response, whether the call succeeded or failed.
    ''' </summary>
    Public Function ExecuteOption(id As String, args As String, path As String)
        Try
            ' Args are split on single spaces, so a value that contains spaces, such as a path,
            ' spreads across several list items.
            ErrorMessage = Login(args.Split(" "c).ToList(), path)

            If String.IsNullOrEmpty(ErrorMessage) = False Then
                Throw New Exception(ErrorMessage)
            End If

            ' Must run after Login, which fills ParameterList. It may replace the connection
            ' strings that Login validated.
            VerifySelectProject()


            Select Case OptionKey
                Case "CNACUSESAUTO"
                    ' Blocks until the worker finishes. A failure recorded in ErrorMessage comes
                    ' out here as an exception, which the catch below turns into the error
                    ' response.
                    RunProcess(AddressOf SyncDownloadAcuses, Me.ParameterList)
                    ' Ten pipe-separated fields: status 1, the OK flag, the message and seven
                    ' empty fields. This meets the minimum of 10 that GetResponseFromString
                    ' requires.
                    Return GetResponseFromString(String.Format("{0}|{1}|{2}|||||||", 1, True, "Acuses de cancelacion descargados correctamente."))
                Case Else
                    Throw New Exception(String.Format("No se encontró la opción [{0}].", OptionKey))
            End Select

        Catch ex As Exception
            Return GetResponseFromString(String.Format("{0}|{1}|{2}|||||||", 0, False, ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty string on success or a user-facing message when a check fails. Unexpected
    ''' exceptions are rethrown with a "Login:" prefix. After any path= item is removed, the first
    ''' two items go to ExistUsuario_, the third is the option key, and the rest are option
    ''' parameters.
    ''' </summary>
    Private Function Login(parameters As List(Of String), path As String) As String
        Try
            ' A path= item may appear anywhere. It overrides the path argument and is removed so
            ' the positional indexes below line up.
            Dim tmpPath = parameters.Find(Function(x) x.Contains("path="))
            If (String.IsNullOrEmpty(tmpPath)) Then
                Environment.CurrentDirectory = path
            Else
                Environment.CurrentDirectory = tmpPath.Replace("path=", "")
                parameters.Remove(tmpPath)
            End If

            ' The config is built only when none exists or its system connection string is empty.
            ' Later calls reuse whatever VerifySelectProject last set.
            If [GLOBAL].CONFIG Is Nothing OrElse String.IsNullOrEmpty([GLOBAL].CONFIG.SystemConnectionString) Then
                [GLOBAL].CONFIG = New LORVAVEX.PROCNASA.BusinessLayer.CLS_Config99("Lorvavex", Environment.CurrentDirectory)
                [GLOBAL].CONFIG.Read()
                ' SIST takes the Estuder string and BOOK takes the system string.
                ' VerifySelectProject repeats this same mapping.
                [GLOBAL].CONFIG.CONN_STRING_SIST = [GLOBAL].CONFIG.EstuderConnectionString
                [GLOBAL].CONFIG.CONN_STRING_PASS = [GLOBAL].CONFIG.PassConnectionString
                [GLOBAL].CONFIG.CONN_STRING_BOOK = [GLOBAL].CONFIG.SystemConnectionString
                [GLOBAL].CONFIG.CLAVE_SISTEMA = "CancelaNET"
            End If

            ' A failed connection returns a message instead of throwing, and ExecuteOption turns
            ' that message into the error response.
            If DataAccess.SqlHelper.VerifyDatabaseConnection([GLOBAL].CONFIG.SystemConnectionString) = False Then
                MessageProgress &= String.Format("{0} - No fue posible conectarse a los datos de conexión: {1}{2}", DateTime.Now, [GLOBAL].CONFIG.ProjectName, Environment.NewLine)

                Return String.Format("No fue posible conectarse con los datos de conexión: {0}", [GLOBAL].CONFIG.ProjectName)
            End If

            ' Example: "ana x CNACUSESAUTO 0 30" checks user ana, sets OptionKey to CNACUSESAUTO
            ' and sets ParameterList to {"0","30"}.
            If parameters.Count > 1 Then
                If PROCNASA.Classes.CLS_USUARIO.ExistUsuario_(parameters(0), parameters(1)) Then
                    [GLOBAL].gUsuario = PROCNASA.Classes.CLS_USUARIO.GetUsuaurioByLogin_(parameters(0))
                Else
                    Return "El usuario especificado no existe, favor de verificar los datos."
                End If
            Else
                Return "No se extablecieron los datos de usuario."
            End If

            If parameters.Count > 2 Then
                OptionKey = parameters(2)
                ' With exactly three items, ParameterList is left untouched, which is Nothing on a
                ' fresh instance.
                If parameters.Count > 3 Then
                    ParameterList = New List(Of String)
                    For i = 3 To parameters.Count - 1
                        ParameterList.Add(parameters(i))
                    Next
                End If
            Else
                Return "No se ha especificado la opción a ejecutar"
            End If

            Return String.Empty
        Catch ex As Exception
            Throw New Exception(String.Format("Login: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' If a parameter contains "[ProjectId=", looks the project up and rebuilds every connection
    ''' setting from it. Without the marker, or when the lookup returns Nothing, the config keeps
    ''' what Login loaded. Errors are rethrown with a prefix.
    ''' </summary>
    Private Sub VerifySelectProject()
        Try

            If (Me.ParameterList Is Nothing OrElse Me.ParameterList.Count <= 0) Then
                Exit Sub
            End If
            Dim tmpProject = Me.ParameterList.Find(Function(x) x.Contains("[ProjectId="))

            If String.IsNullOrWhiteSpace(tmpProject) = False Then
                ' Takes the first run of digits, so "[ProjectId=12]" gives "12". With no digits
                ' the value is empty, Convert.ToInt32 throws, and the catch below reports it.
                Dim projectId As String = Regex.Match(tmpProject, "\d+").Value
                Dim proj_bal As New CoreFoundation.Chk_Net.BusinessLayer.CLS_Project()
                Dim proj_info As CoreFoundation.CHK_NET.EntityObjects.CLS_ProjectInfo = proj_bal.GetProjectFromSys(Convert.ToInt32(projectId))
                ' The marker is removed before the Nothing check, so it never reaches the worker
                ' as a positional parameter.
                Me.ParameterList.Remove(tmpProject)
                If proj_info Is Nothing Then Exit Sub
                [GLOBAL].CONFIG.DbEstuder = proj_info.EstuderDatabase
                [GLOBAL].CONFIG.DbPass = proj_info.PasswordDatabase
                [GLOBAL].CONFIG.DbSystem = proj_info.EbookDatabase
                [GLOBAL].CONFIG.Password = proj_info.PasswordPassword
                [GLOBAL].CONFIG.ProjectName = proj_info.ConfigurationName
                [GLOBAL].CONFIG.Server = proj_info.PasswordServer
                [GLOBAL].CONFIG.Username = proj_info.PasswordUser
                [GLOBAL].CONFIG.LicenseCode = proj_info.IdSerial.ToString()
                [GLOBAL].CONFIG.ProjectCode = proj_info.Id.ToString()
                [GLOBAL].CONFIG.LicenseObjectId = proj_info.LicenseObjectId
                [GLOBAL].CONFIG.LicenseSerial = proj_info.LicenseSerial

                ' A non-empty user name selects SQL authentication with uid and pwd; otherwise
                ' integrated security is used. All three strings share the server and credentials
                ' and differ only in the database.
                If Not String.IsNullOrEmpty([GLOBAL].CONFIG.Username) Then
                    [GLOBAL].CONFIG.SystemConnectionString = _
                        String.Format("server={0};uid={1};pwd={2};database={3}",
                                      [GLOBAL].CONFIG.Server.ToString.Trim(),
                                      [GLOBAL].CONFIG.Username.ToString.Trim(),
                                      [GLOBAL].CONFIG.Password.ToString.Trim(),
                                      [GLOBAL].CONFIG.DbSystem.ToString.Trim())

                    [GLOBAL].CONFIG.PassConnectionString = _
                        String.Format("server={0};uid={1};pwd={2};database={3}",
                                      [GLOBAL].CONFIG.Server.ToString.Trim(),
                                      [GLOBAL].CONFIG.Username.ToString.Trim(),
                                      [GLOBAL].CONFIG.Password.ToString.Trim(),
                                      [GLOBAL].CONFIG.DbPass.ToString.Trim())

                    [GLOBAL].CONFIG.EstuderConnectionString = _
                        String.Format("server={0};uid={1};pwd={2};database={3}",
                                      [GLOBAL].CONFIG.Server.ToString.Trim(),
                                      [GLOBAL].CONFIG.Username.ToString.Trim(),
                                      [GLOBAL].CONFIG.Password.ToString.Trim(),
                                      [GLOBAL].CONFIG.DbEstuder.ToString.Trim())
                Else
                    [GLOBAL].CONFIG.SystemConnectionString = _
                        String.Format("Persist Security Info=False; Integrated Security=True; Initial Catalog={0}; Server={1}", [GLOBAL].CONFIG.DbSystem.ToString.Trim(), [GLOBAL].CONFIG.Server.ToString.Trim())

                    [GLOBAL].CONFIG.PassConnectionString = _
                        String.Format("Persist Security Info=False; Integrated Security=True; Initial Catalog={0}; Server={1}", [GLOBAL].CONFIG.DbPass.ToString.Trim(), [GLOBAL].CONFIG.Server.ToString.Trim())

                    [GLOBAL].CONFIG.EstuderConnectionString = _
                        String.Format("Persist Security Info=False; Integrated Security=True; Initial Catalog={0}; Server={1}", [GLOBAL].CONFIG.DbEstuder.ToString.Trim(), [GLOBAL].CONFIG.Server.ToString.Trim())
                End If

                [GLOBAL].CONFIG.CONN_STRING_SIST = [GLOBAL].CONFIG.EstuderConnectionString
                [GLOBAL].CONFIG.CONN_STRING_PASS = [GLOBAL].CONFIG.PassConnectionString
                [GLOBAL].CONFIG.CONN_STRING_BOOK = [GLOBAL].CONFIG.SystemConnectionString
                [GLOBAL].CONFIG.CLAVE_SISTEMA = "CancelaNET"
                ' Only the system string is tested. A failure aborts with the project id in the
                ' message.
                If DataAccess.SqlHelper.VerifyDatabaseConnection([GLOBAL].CONFIG.SystemConnectionString) = False Then
                    Throw New Exception(String.Format("No fue posible conectarse al proyecto especificado: {0}", projectId))
                End If
            End If
        Catch ex As Exception
            Throw New Exception(String.Format("VerifySelectProject: {0}", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Expects at least 10 pipe-separated fields; fewer gives a default Response with nothing set.
    ''' The second field sets OK when it reads "true", ignoring case and surrounding spaces. The
    ''' third field becomes Description. The first ten fields fill columns Campo1 to Campo10 of one
    ''' row, and any further fields are ignored.
    ''' </summary>
    Private Function GetResponseFromString(resultMessage As String) As PROCNASA.BusinessLayer.CLS_ServerZeroClient.Response
        Try
            Dim ResponseOBJ = New PROCNASA.BusinessLayer.CLS_ServerZeroClient.Response()
            Dim tmp = resultMessage.Split("|"c)
            If tmp.Length < 10 Then
                Return ResponseOBJ
            End If
            If tmp(1).ToLower().Trim() = "true" Then
                ResponseOBJ.OK = True
            Else
                ResponseOBJ.OK = False
            End If
            ResponseOBJ.Description = tmp(2)
            Dim Table As New DataTable("Response")
            For i = 1 To 10
                Table.Columns.Add(String.Format("Campo{0}", i.ToString()))
            Next
            Dim Row As DataRow = Table.NewRow()
            For i = 0 To 9
                Row(i) = CStr(tmp(i))
            Next
            Table.Rows.Add(Row)
            Dim Ds As New DataSet("Result")
            Ds.Tables.Add(Table)
            ResponseOBJ.Data = Ds.GetXml()
            Return ResponseOBJ
        Catch ex As Exception
            Throw New Exception(String.Format("GetResponseFromString: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Runs the worker on a new single-threaded-apartment thread and waits for it, so the call is
    ''' synchronous. Exceptions inside the worker do not cross threads, so the worker must catch
    ''' them and set ErrorMessage, which is checked after Join.
    ''' </summary>
    Private Sub RunProcess(ByVal Process As ParameterizedThreadStart, args As List(Of String))
        Try
            Dim Proceso As New Thread(Process)
            Proceso.SetApartmentState(Threading.ApartmentState.STA)
            Proceso.Start(args)
            Proceso.Join()
            If String.IsNullOrEmpty(ErrorMessage) = False Then
                Throw New Exception(ErrorMessage)
            End If
        Catch ex As Exception
            Throw New Exception(String.Format("RunProcess: {0}", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Worker body run by RunProcess. ParameterList(0) goes to GetComprobantesByRangeDate and picks
    ''' the process: 0 means issued, any other value means received. ParameterList(1) is the number
    ''' of days back. The method refreshes missing statuses, collects the UUIDs of cancelled
    ''' invoices whose final receipt is missing, and passes them to CLS_SATCancelados.
    ''' </summary>
    Public Sub SyncDownloadAcuses(ParameterList As Object)
        Try
            If ParameterList Is Nothing OrElse ParameterList.Count = 0 Then
                Throw New Exception("No se recuperaron los parámetros necesarios")
            End If
            Dim dias As Integer = Convert.ToInt32(ParameterList(1))
            ' Example: a value of 7 covers the range from seven days before today through today.
            Dim fechaInicial As Date = Date.Today.AddDays(-dias)
            Dim facturasCancelacion_BAL As New Facturak.BusinessLayer.CLS_FacturasCancelacion_BAL()
            Dim faturasCancelacion_List As List(Of Facturak.EntityObjects.CLS_FacturasCancelacion_Info) = New List(Of Facturak.EntityObjects.CLS_FacturasCancelacion_Info)
            faturasCancelacion_List = facturasCancelacion_BAL.GetComprobantesByRangeDate(fechaInicial, Date.Today, Convert.ToInt32(ParameterList(0)))
            Dim uuids As List(Of String) = New List(Of String)
            If faturasCancelacion_List IsNot Nothing AndAlso faturasCancelacion_List.Count > 0 Then
                ' Se adiciona una consulta para obtener el estatus de las facturas 04/MAY/2021
                For Each itemfactCanc As Facturak.EntityObjects.CLS_FacturasCancelacion_Info In faturasCancelacion_List
                    ' Status is queried only when emisor, receptor, total and UUID are all filled
                    ' and Estatus is still blank. The result is upper-cased and saved, so the
                    ' record is skipped on later runs.
                    If (String.IsNullOrWhiteSpace(itemfactCanc.RFCEmisor) = False) AndAlso (String.IsNullOrWhiteSpace(itemfactCanc.RFCReceptor) = False) AndAlso (String.IsNullOrWhiteSpace(itemfactCanc.Total) = False) AndAlso (String.IsNullOrWhiteSpace(itemfactCanc.UUID) = False) AndAlso (String.IsNullOrWhiteSpace(itemfactCanc.Estatus)) Then
                        Dim cfdiStatus As Facturak.EntityObjects.CLS_CfdiStatusInfo = Facturak.BusinessLayer.CLS_ComprobanteBAL.GetCfdiStatus(itemfactCanc.RFCEmisor, itemfactCanc.RFCReceptor, itemfactCanc.Total, itemfactCanc.UUID)
                        itemfactCanc.Estatus = cfdiStatus.Estado.ToUpper()
                        facturasCancelacion_BAL.UpdateEstatusCancelacion(itemfactCanc)
                    End If
                    ' Selection uses EstatusCancelacion, not the Estatus that was just refreshed.
                    If (itemfactCanc.EstatusCancelacion.ToString().ToUpper().Trim() = "CANCELADO") Then
                        If String.IsNullOrEmpty(itemfactCanc.AcuseCancelacionFinal) Then
                            uuids.Add(itemfactCanc.UUID)
                        Else
                            ' A stored receipt still counts as missing when GetFile returns no
                            ' path or the file is gone from disk, so deleted files are downloaded
                            ' again.
                            Dim acusePath As String = facturasCancelacion_BAL.GetFile(itemfactCanc.Id, "AcuseCancelacionFinal")
                            If (String.IsNullOrEmpty(acusePath) OrElse Not IO.File.Exists(acusePath)) Then
                                uuids.Add(itemfactCanc.UUID)
                            End If
                        End If
                    End If
                Next
            End If
            If uuids IsNot Nothing AndAlso uuids.Count > 0 Then
                Dim clsCanceled As New CLS_SATCancelados() With {
                    .InitialDate = Nothing,
                    .EndDate = Nothing,
                    .UUIDS = uuids,
                    .CurrentProcess = IIf(Convert.ToInt32(ParameterList(0)) = 0, CLS_SATCancelados.Process.CanceledInvoicesIssued, CLS_SATCancelados.Process.CanceledInvoicesReceived),
                    .DownloadPath = String.Empty,
                    .IsKeepFiles = False,
                    .WaitForFinish = True
                }
                clsCanceled.Start()
                ' A failure reported by CLS_SATCancelados is rethrown here and ends up in
                ' ErrorMessage through the catch below.
                If String.IsNullOrEmpty(clsCanceled.ErrorMessage) = False Then
                    Throw New Exception(clsCanceled.ErrorMessage)
                End If
            End If
        Catch ex As Exception
            ' Recording the error instead of throwing it is what lets RunProcess see the failure
            ' back on the calling thread.
            ErrorMessage = String.Format("SyncSearchAndDOwnloadDocuments: {0}", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Evento que controla el cambio de progreso del proceso
    ''' </summary>
    Private Shared Sub OnProgressChanged(sender As Object, e As CLS_WebBrowser.ProgressEventArgs)
        Try
            ' Each progress event adds one timestamped line through SetMessage.
            SetMessage(e.Caption, e.Description)
        Catch ex As Exception
            Throw New Exception(String.Format("OnProgressChanged: {0}", ex.Message))
        End Try
    End Sub

    Private Shared Sub OnFinishedView(sender As Object, e As EventArgs)
        Try
            ' Adds a timestamped completion line to MessageProgress.
            MessageProgress &= String.Format("{0}: Finalizado Correctamente{1}", DateTime.Now, Environment.NewLine)
        Catch ex As Exception
            Throw New Exception(String.Format("OnFinished: {0}", ex.Message))
        End Try
    End Sub

    Private Shared Sub OnError(sender As Object, e As EventArgs)
        ' Raises the cancellation object's own ErrorMessage as an exception. Sender must be a
        ' CLS_SATCancelados, or DirectCast throws InvalidCastException.
        Throw New Exception(DirectCast(sender, CLS_SATCancelados).ErrorMessage)
    End Sub

    ''' <summary>
    ''' Adds one line in the form "time: caption - description". A formatting failure is written
    ''' into MessageProgress instead of being thrown.
    ''' </summary>
    Private Shared Sub SetMessage(Caption As String, Description As String)
        Try
            MessageProgress &= String.Format("{0}: {1} - {2}{3}", DateTime.Now, Caption, Description, Environment.NewLine)
        Catch ex As Exception
            MessageProgress &= String.Format("SetMessage = {0}{1}", ex.Message, Environment.NewLine)
        End Try
    End Sub
End Class
