' Opens the cancellation receipt PDF for the one grid row the user picked, and downloads it when
' no stored copy exists. The click handler first asks OpenFile for the stored request receipt. If
' none is found, it opens the stored final receipt or, when that field is empty, starts a
' CLS_SATCancelados download. That download reports back through OnProgressChanged, OnFinishedView
' and OnError. The splash and AcuseUUID fields carry state from the start of the download to those
' callbacks. The file also holds a row-locking helper that runs inside a caller's transaction, and
' a shared logger that appends to text files in dated folders.
Imports System.IO
Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid.Views.Grid.ViewInfo
Imports DevExpress.XtraGrid.Views.Grid
Imports LORVAVEX.MINETRA.WinForms

Imports LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Facturak.EntityObjects

Imports LORVAVEX.MINETRA.Satelites.CancelaNET.Classes
Imports LORVAVEX.MINETRA.Satelites.CancelaNET.EntityObjects


Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports System.Data.SqlClient

Partial Public Class CancelacionResponseForm
    Inherits eBookGeneralRibbonForm

    ''' <summary>
    ''' Created on first use by SetMessageToSplash, then disposed and set back to Nothing by
    ''' CloseSplash, so each download gets a fresh wait form.
    ''' </summary>
    Private splash As DevExpress.XtraSplashScreen.SplashScreenManager
    ''' <summary>The UUID whose receipt is being downloaded, opened by OnFinishedView.</summary>
    Private AcuseUUID As String

    ''' <summary>
    ''' Both table names come from CLS_MAESTRA for the given book, and both UPDATEs run as one batch
    ''' in the caller's transaction. Setting NUM_DOC to itself changes no data, but the database
    ''' takes row locks that last until the transaction ends. If either table name is blank, no
    ''' Return is reached and the function yields the Integer default of 0.
    ''' </summary>
    Public Function LockBookByUpdate(BookName As String, Id As Integer, transaction As LORVAVEX.PROCNASA.DataAccess.CLS_SqlCommandWithTransaction) As Integer

        Try

            Dim MAESTRA = New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA
            Dim TABLA_MAESTRA As String = MAESTRA.GetHeaderTableName(BookName)
            Dim TABLA_DETALLE As String = MAESTRA.GetDetailTableName(BookName)

            If Not String.IsNullOrWhiteSpace(TABLA_MAESTRA) AndAlso _
              Not String.IsNullOrWhiteSpace(TABLA_DETALLE) Then

                ' Id is formatted directly into the SQL text, so Id 15 gives "WHERE NUM_DOC = 15".
                ' vbNewLine separates this statement from the detail-table one.
                Dim strSQL As String = String.Format("UPDATE {0} SET NUM_DOC = NUM_DOC WHERE NUM_DOC = {1} {2}", TABLA_MAESTRA, Id, vbNewLine)
                strSQL += String.Format("UPDATE {0} SET NUM_DOC = NUM_DOC WHERE NUM_DOC = {1}", TABLA_DETALLE, Id)


                Return transaction.ExecuteNonQuery(strSQL)

            End If


        Catch ex As Exception
            ' Only the message is kept, prefixed with the method name. The original exception is
            ' not attached.
            Throw New Exception(String.Format("LockBookByUpdate :{0}", ex.Message))
        End Try

    End Function

    ''' <summary>
    ''' For a file name "Errores", a line goes to BaseDirectory +
    ''' "Logs/&lt;year&gt;/&lt;month&gt;/&lt;day&gt;/Errores.txt". Month and day are not
    ''' zero-padded, so March gives the folder "3".
    ''' </summary>
    Public Shared Sub Logs(nombreArchivo As String, descripcion As String)
        Dim todayYear As String = String.Format("{0}{1}/{2}/{3}/{4}", AppDomain.CurrentDomain.BaseDirectory, "Logs", DateTime.Now.Year.ToString(), DateTime.Now.Month.ToString(), DateTime.Now.Day.ToString())
        If Not Directory.Exists(todayYear) Then
            ' CreateDirectory also creates any missing parent levels, such as Logs or the year
            ' folder.
            Directory.CreateDirectory(todayYear)
        End If

        Dim pathCompletoString As String = String.Format("{0}/{1}.txt", todayYear, nombreArchivo)


        ' The True argument opens the file for appending and creates it if it does not exist.
        Dim fs As StreamWriter = New StreamWriter(pathCompletoString, True)

        Dim logs As String = String.Format("{0} >>> {1}", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"), descripcion)

        fs.WriteLine(logs)

        fs.Close()
    End Sub


    ''' <summary>
    ''' bEnableEvents blocks re-entry while a click is being handled. Exactly one row must be
    ''' selected, and the UUID is then read from the focused row.
    ''' </summary>
    Private Sub AcuseCancelacionPDFBarButtonItem_ItemClick(sender As Object, e As ItemClickEventArgs) Handles AcuseCancelacionPDFBarButtonItem.ItemClick

        Try

            If bEnableEvents Then

                bEnableEvents = False

                Me.Cursor = Cursors.WaitCursor

                If FacturasGridView.SelectedRowsCount = 0 Then
                    MessageBox.Show("Debe seleccionar un registro", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    ' Exit Sub still runs the Finally block, so the flag and the cursor are
                    ' restored.
                    Exit Sub
                ElseIf FacturasGridView.SelectedRowsCount > 1 Then
                    MessageBox.Show("Debe seleccionar un solo registro", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If

                ' The stored request receipt takes priority. The final receipt and the download
                ' are tried only when OpenFile returns False.
                If Not OpenFile(CType(FacturasGridView.GetRowCellValue(FacturasGridView.FocusedRowHandle, "UUID"), String)) Then


                    'tratar de descargar del sat en caso de no estar disponible el archivo en el sistema
                    Dim DALObj As New CLS_FacturasCancelacion_BAL
                    Dim UUID As String = CType(FacturasGridView.GetRowCellValue(FacturasGridView.FocusedRowHandle, "UUID"), String)
                    Dim objInfo As CLS_FacturasCancelacion_Info = DALObj.GetCancelacionInfo(UUID)


                    If Not objInfo Is Nothing Then
                        ' When the final receipt field is set, its stored path is opened. If that
                        ' path is blank or missing on disk, nothing is shown and no download
                        ' starts.
                        If Not String.IsNullOrWhiteSpace(objInfo.AcuseCancelacionFinal) Then
                            Dim ArchivoPDFAcuseSolicitudCancelacion As String = DALObj.GetFile(objInfo.Id, "AcuseCancelacionFinal")
                            If Not String.IsNullOrWhiteSpace(ArchivoPDFAcuseSolicitudCancelacion) AndAlso _
                                File.Exists(ArchivoPDFAcuseSolicitudCancelacion) Then
                                System.Diagnostics.Process.Start(ArchivoPDFAcuseSolicitudCancelacion)
                            End If
                        Else
                            ' Descargar y registrar en sat y sistema
                            Dim ObjBussines As New CLS_SATCancelados With {
                                .InitialDate = Date.MinValue,
                                .EndDate = Date.MinValue,
                                .UUIDS = New List(Of String) From {UUID},
                                .CurrentProcess = CType(IIf(TipoPendiente = CLS_FacturasCancelacion_Info.eTipoCancelacion.Pendiente, CLS_SATCancelados.Process.DescargarAcuseDeCancelacionPendiente, CLS_SATCancelados.Process.DescargarAcuseDeCancelacionFinalizados), CLS_SATCancelados.Process),
                                .DownloadPath = String.Empty,
                                .IsKeepFiles = False,
                                .WaitForFinish = False
                            }


                            ' All three handlers are attached before Start. TipoPendiente decides
                            ' whether the process downloads pending or finalized receipts.
                            AddHandler ObjBussines.OnProgressChanged, AddressOf OnProgressChanged
                            AddHandler ObjBussines.OnFinished, AddressOf OnFinishedView
                            AddHandler ObjBussines.OnError, AddressOf OnError

                            SetMessageToSplash("Descargando acuses", "Por favor espere...")
                            ' OnFinishedView reads this value, so it must be set before Start. A
                            ' second download started before the first finishes would overwrite
                            ' it.
                            AcuseUUID = UUID
                            ObjBussines.Start()
                        End If

                    End If

                End If

            End If

        Catch ex As Exception
            MessageBox.Show(String.Format("AcuseCancelacionPDFBarButtonItem_ItemClick: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally

            ' This runs on every path, including the early exits. For a download, the cursor
            ' resets even though the wait form stays until a callback closes it.
            bEnableEvents = True

            Me.Cursor = Cursors.Default

        End Try


    End Sub

    ''' <summary>
    ''' Returns True only when a request receipt path is recorded and the file exists on disk. A
    ''' missing record or file gives False, and errors are rethrown with the method name.
    ''' </summary>
    Private Function OpenFile(UUID As String) As Boolean
        Try
            Dim DALObj As New CLS_FacturasCancelacion_BAL
            Dim objInfo As CLS_FacturasCancelacion_Info = DALObj.GetCancelacionInfo(UUID)


            If Not objInfo Is Nothing Then
                Dim ArchivoPDFAcuseSolicitudCancelacion As String = DALObj.GetFile(objInfo.Id, "AcuseCancelacionSolicitud")
                If Not String.IsNullOrWhiteSpace(ArchivoPDFAcuseSolicitudCancelacion) AndAlso _
                File.Exists(ArchivoPDFAcuseSolicitudCancelacion) Then
                    ' With a file path, Process.Start opens the document in the program associated
                    ' with its extension.
                    System.Diagnostics.Process.Start(ArchivoPDFAcuseSolicitudCancelacion)
                    Return True
                End If

            End If

            Return False
        Catch ex As Exception
            Throw New Exception(String.Format("OpenFile: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Each progress event updates the wait form text, creating and showing the form if needed.
    ''' </summary>
    Private Sub OnProgressChanged(sender As Object, e As CLS_WebBrowser.ProgressEventArgs)
        SetMessageToSplash(e.Caption, e.Description)
    End Sub

    ''' <summary>
    ''' Reads the error text from the sender, which must be the CLS_SATCancelados that raised the
    ''' event.
    ''' </summary>
    Private Sub OnError(sender As Object, e As EventArgs)
        ' The wait form is closed before the error is shown, so it does not stay on
        ' screen after a failure.
        CloseSplash()
        Dim obj As CLS_SATCancelados = CType(sender, CLS_SATCancelados)
        MessageBox.Show(String.Format("OnError: {0}", obj.ErrorMessage), "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' OpenFile's return value is ignored here. The success message appears even when no request
    ''' receipt file was found.
    ''' </summary>
    Private Sub OnFinishedView(sender As Object, e As EventArgs)

        Try

            CloseSplash()

            ' This opens the UUID captured when the download started, not the row that has
            ' focus when it finishes.
            OpenFile(AcuseUUID)

            MessageBox.Show("Finalizado Correctamente", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)

        Catch ex As Exception
            MessageBox.Show(String.Format("OnFinished: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    Private Sub SetMessageToSplash(Caption As String, Description As String)
        If splash Is Nothing Then
            ' The form is tied to this window and uses WaitForm1 as its wait screen.
            splash = New DevExpress.XtraSplashScreen.SplashScreenManager(Me, GetType(LORVAVEX.MINETRA.WinForms.WaitForm1), False, False)
        End If
        If Not splash.IsSplashFormVisible Then
            splash.ShowWaitForm()
        End If

        splash.SetWaitFormCaption(Caption)
        splash.SetWaitFormDescription(Description)

    End Sub

    ''' <summary>
    ''' Does nothing when no wait form exists. After disposal, the next SetMessageToSplash builds a
    ''' new one.
    ''' </summary>
    Private Sub CloseSplash()

        If Not splash Is Nothing Then
            If splash.IsSplashFormVisible Then
                splash.CloseWaitForm()
            End If
            splash.Dispose()
            splash = Nothing
        End If

    End Sub

End Class
