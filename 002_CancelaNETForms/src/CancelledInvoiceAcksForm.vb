' Lets the user pick a date range and a folder, download acknowledgement PDFs through
' CLS_SATCancelados, and list the downloaded files in a grid. Each download method sets up a fresh
' CLS_SATCancelados and runs its Start() call while a wait form is shown. It then rebuilds the
' grid from the PDFs in the chosen folder. The wait form lives in the shared splash field. Every
' event handler uses bEnableEvents as a reentrancy guard and closes the splash in its Finally
' block.
Imports LORVAVEX.MINETRA
Imports LORVAVEX.MINETRA.Satelites
Imports Evrera
Imports eFacturas
Imports LORVAVEX.MINETRA.Archivos.Archivo
Imports LORVAVEX.MINETRA.WinForms.Resources.Icons
Imports System.ComponentModel
Imports eFacturas.Satelites.eComprobantes.Classes
Imports LORVAVEX.MINETRA.Satelites.CancelaNET.Classes

Public Class CancelledInvoiceAcksForm
#Region "Methods"
    ''' <summary>
    ''' Never returns False: each failed check throws, and the message is re-thrown with a
    ''' "FormIsValid(): " prefix. Callers' If tests therefore only see True, and failures reach
    ''' their Catch blocks. Equal start and finish dates pass the check.
    ''' </summary>
    Private Function FormIsValid() As Boolean
        Try
            If FinishDateEdit.DateTime < InitialDateEdit.DateTime Then
                Throw New Exception("Ingrese un rango de fechas válido")
            End If

            If String.IsNullOrEmpty(PathButtonEdit.Text) Then
                Throw New Exception("Debe seleccionar el directorio donde se descargarán los acuses.")
            End If

            Return True
        Catch ex As Exception
            Throw New Exception($"FormIsValid(): {ex.Message}")
        End Try
    End Function


    ''' <summary>
    ''' Downloads for the whole chosen range, with an empty UUIDS list.
    ''' </summary>
    Private Sub DownloadAcusesFacturasEmitidas()
        Try
            Dim ClsCancel As New CLS_SATCancelados With {
                .DownloadPath = PathButtonEdit.Text.Replace("\", "\\")
            }

            ' Widens the picked dates to whole days. For example, a start of 3:15 PM becomes
            ' 00:00:00 on that day, and the finish becomes 23:59:59 on its own day.
            ClsCancel.InitialDate = New Date(InitialDateEdit.DateTime.Year, InitialDateEdit.DateTime.Month, InitialDateEdit.DateTime.Day, 0, 0, 0)
            ClsCancel.EndDate = New Date(FinishDateEdit.DateTime.Year, FinishDateEdit.DateTime.Month, FinishDateEdit.DateTime.Day, 23, 59, 59)
            ClsCancel.UUIDS = New List(Of String)
            ClsCancel.CurrentProcess = CLS_SATCancelados.Process.GetEmitidasAcuse

            SetMessageToSplash("Descargando acuses", "Por favor espere")
            ' Start runs synchronously between showing and closing the wait form. If it throws,
            ' CloseSplash here is skipped, which is why the calling handler's Finally also closes
            ' it.
            ClsCancel.Start()
            CloseSplash()
            LoadFilesInGrid()
        Catch ex As Exception
            Throw New Exception($"DownloadAcusesFacturasEmitidas: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as the issued-invoice download, but with Process.GetRecibidasAcuse.
    ''' </summary>
    Private Sub DownloadAcusesFacturasRecibidas()
        Try
            Dim ClsCancel As New CLS_SATCancelados With {
               .DownloadPath = PathButtonEdit.Text.Replace("\", "\\")
            }

            ClsCancel.InitialDate = New Date(InitialDateEdit.DateTime.Year, InitialDateEdit.DateTime.Month, InitialDateEdit.DateTime.Day, 0, 0, 0)
            ClsCancel.EndDate = New Date(FinishDateEdit.DateTime.Year, FinishDateEdit.DateTime.Month, FinishDateEdit.DateTime.Day, 23, 59, 59)
            ClsCancel.UUIDS = New List(Of String)
            ClsCancel.CurrentProcess = CLS_SATCancelados.Process.GetRecibidasAcuse

            SetMessageToSplash("Descargando acuses", "Por favor espere")
            ClsCancel.Start()
            CloseSplash()
            LoadFilesInGrid()
        Catch ex As Exception
            Throw New Exception($"DownloadAcusesFacturasEmitidas: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Asks for a single UUID instead of a date range, so InitialDate and EndDate are left unset.
    ''' IsKeepFiles is set only on this path.
    ''' </summary>
    Private Sub DownloadAcuseUUIDEmitida(UUID As String)
        Try
            Dim ClsCancel As New CLS_SATCancelados With {
                .DownloadPath = PathButtonEdit.Text.Replace("\", "\\"),
                .UUIDS = New List(Of String)({UUID}),
                .CurrentProcess = CLS_SATCancelados.Process.GetEmitidaAcuseUUID,
                .IsKeepFiles = True
            }

            SetMessageToSplash("Descargando acuses", "Por favor espere")
            ClsCancel.Start()
            CloseSplash()
            LoadFilesInGrid()
        Catch ex As Exception
            Throw New Exception($"DownloadAcusesFacturasEmitidas: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the grid from the PDFs directly inside the chosen folder. Subfolders are not
    ''' searched. It reads PathButtonEdit.Text as typed, without the doubled backslashes passed to
    ''' CLS_SATCancelados.
    ''' </summary>
    Private Sub LoadFilesInGrid()
        Try

            ' Binding a fresh empty list first clears the previous rows, so repeated downloads do
            ' not duplicate entries.
            FacturasCanceladasGridControl.DataSource = GridDataSource()

            Dim Files() As String = IO.Directory.GetFiles(PathButtonEdit.Text, "*.pdf", IO.SearchOption.TopDirectoryOnly)
            For Each f In Files
                ' AddNewRow works because GridDataSource sets AllowNew. The following
                ' SetRowCellValue calls fill that pending row through NewItemRowHandle.
                FacturasCanceladasGridView.AddNewRow()
                FacturasCanceladasGridView.SetRowCellValue(DevExpress.XtraGrid.GridControl.NewItemRowHandle, FacturasCanceladasGridView.Columns("Archivo"), f)
                ' FolioFiscal is the text after the first underscore in the file name, minus
                ' ".pdf". For example, "C:\Acuses\ACK_ABC123.pdf" gives "ABC123". IndexOf
                ' searches only the file name, so folder names do not move the cut.
                ' With no underscore, IndexOf gives -1, the start becomes 0, and the whole
                ' file name without ".pdf" is shown.
                FacturasCanceladasGridView.SetRowCellValue(DevExpress.XtraGrid.GridControl.NewItemRowHandle, FacturasCanceladasGridView.Columns("FolioFiscal"), IO.Path.GetFileName(f)?.Substring(IO.Path.GetFileName(f).IndexOf("_") + 1)?.Replace(".pdf", ""))
            Next
        Catch ex As Exception
            Throw New Exception($"LoadFilesInGrid: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Wait-form manager shared by SetMessageToSplash and CloseSplash. It is Nothing whenever no
    ''' wait form is active.
    ''' </summary>
    Dim splash As DevExpress.XtraSplashScreen.SplashScreenManager
    ''' <summary>
    ''' Creates the manager lazily and shows the form only if it is hidden. Repeated calls therefore
    ''' just update the caption and description.
    ''' </summary>
    Private Sub SetMessageToSplash(Caption As String, Description As String)
        If splash Is Nothing Then splash = New DevExpress.XtraSplashScreen.SplashScreenManager(Me, GetType(WinForms.WaitForm1), False, False)
        If Not splash.IsSplashFormVisible Then splash.ShowWaitForm()
        splash.SetWaitFormCaption(Caption)
        splash.SetWaitFormDescription(Description)
    End Sub

    ''' <summary>
    ''' Disposes the manager and resets it to Nothing, so the next SetMessageToSplash builds a new
    ''' one. Calling it twice is harmless.
    ''' </summary>
    Private Sub CloseSplash()
        If splash IsNot Nothing Then
            If splash.IsSplashFormVisible Then splash.CloseWaitForm()
            splash.Dispose()
            splash = Nothing
        End If
    End Sub
#End Region
#Region "Handles"

    ''' <summary>
    ''' Runs once while bEnableEvents is cleared, so control events raised during setup are ignored.
    ''' </summary>
    Private Sub xCNP140010_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If bEnableEvents Then
            Try
                Cursor = Cursors.WaitCursor
                bEnableEvents = False

                FormNameBarStaticItem.Caption = Name
                InitialDateEdit.DateTime = Date.Now
                ' The default range runs from today to tomorrow, which passes the date check in
                ' FormIsValid.
                FinishDateEdit.DateTime = Date.Now.AddDays(1)
                FacturasCanceladasGridControl.DataSource = GridDataSource()

            Catch ex As Exception
                MessageBox.Show($"xCNP110110_Load: {ex.Message}", "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Finally
                Cursor = Cursors.Default
                bEnableEvents = True
            End Try
        End If
    End Sub

    ''' <summary>
    ''' CloseSplash in Finally hides the wait form even when the download throws midway.
    ''' </summary>
    Private Sub SyncFacturasEmitidasButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles SyncFacturasEmitidasButtonItem.ItemClick
        If bEnableEvents Then
            Try
                Cursor = Cursors.WaitCursor
                bEnableEvents = False

                If FormIsValid() Then DownloadAcusesFacturasEmitidas()

            Catch ex As Exception
                MessageBox.Show($"SyncFacturasEmitidasButtonItem_ItemClick: {ex.Message}", "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Finally
                Cursor = Cursors.Default
                bEnableEvents = True
                CloseSplash()
            End Try
        End If
    End Sub

    Private Sub SyncFacturasRecibidasButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles SyncFacturasRecibidasButtonItem.ItemClick
        If bEnableEvents Then
            Try
                Cursor = Cursors.WaitCursor
                bEnableEvents = False

                If FormIsValid() Then DownloadAcusesFacturasRecibidas()

            Catch ex As Exception
                MessageBox.Show($"SyncFacturasRecibidasButtonItem_ItemClick: {ex.Message}", "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Finally
                Cursor = Cursors.Default
                bEnableEvents = True
                CloseSplash()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Only the save path is checked here. Dates do not apply to the single-UUID download.
    ''' </summary>
    Private Sub SyncFacturaRecibidaUUIDButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles SyncFacturaRecibidaUUIDButtonItem.ItemClick
        If bEnableEvents Then
            Try
                Cursor = Cursors.WaitCursor
                bEnableEvents = False

                If String.IsNullOrEmpty(PathButtonEdit.Text) Then
                    Throw New Exception("Debe seleccionar la ruta de guardado.")
                End If


                Dim args = New DevExpress.XtraEditors.XtraInputBoxArgs With {
                    .Caption = "Buscar acuse por UUID",
                    .Prompt = "Ingrese el UUID",
                    .DefaultButtonIndex = 0
                }

                ' Args_Showing gives the input box this form's icon.
                AddHandler args.Showing, AddressOf Args_Showing
                args.Editor = New DevExpress.XtraEditors.TextEdit()
                Dim UUID As Object = DevExpress.XtraEditors.XtraInputBox.Show(args)

                ' Only a Nothing result is rejected. Any other value is converted with ToString
                ' and passed to the download.
                If UUID Is Nothing Then Throw New Exception("Debe ingresar el UUID")

                DownloadAcuseUUIDEmitida(UUID.ToString())
            Catch ex As Exception
                MessageBox.Show($"SyncFacturaRecibidaUUIDButtonItem_ItemClick: {ex.Message}", "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Finally
                Cursor = Cursors.Default
                bEnableEvents = True
                CloseSplash()
            End Try
        End If
    End Sub

    Private Sub PathButtonEdit_ButtonClick(sender As Object, e As DevExpress.XtraEditors.Controls.ButtonPressedEventArgs) Handles PathButtonEdit.ButtonClick
        If bEnableEvents Then
            Try
                Cursor = Cursors.WaitCursor
                bEnableEvents = False

                Using FolderDialog As New FolderBrowserDialog
                    If FolderDialog.ShowDialog() = DialogResult.OK Then
                        PathButtonEdit.Text = FolderDialog.SelectedPath
                    End If
                End Using
            Catch ex As Exception
                MessageBox.Show($"PathButtonEdit_ButtonClick: {ex.Message}", "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Finally
                Cursor = Cursors.Default
                bEnableEvents = True
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Opens the focused row's file with Process.Start, which hands the PDF path to the shell. If
    ''' the focused row has no Archivo value, ToString throws and the warning box reports it.
    ''' </summary>
    Private Sub DownloadFileButton_ButtonClick(sender As Object, e As DevExpress.XtraEditors.Controls.ButtonPressedEventArgs) Handles DownloadFileButton.ButtonClick
        If bEnableEvents Then
            Try
                Cursor = Cursors.WaitCursor
                bEnableEvents = False

                Dim File As String = FacturasCanceladasGridView.GetRowCellValue(FacturasCanceladasGridView.FocusedRowHandle, "Archivo").ToString()
                If Not String.IsNullOrEmpty(File) Then Process.Start(File)

            Catch ex As Exception
                MessageBox.Show($"DownloadFileButton_ButtonClick: {ex.Message}", "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Finally
                Cursor = Cursors.Default
                bEnableEvents = True
            End Try
        End If
    End Sub

    Private Sub Args_Showing(sender As Object, e As DevExpress.XtraEditors.XtraMessageShowingArgs)
        e.Form.Icon = Icon
    End Sub
#End Region

    ''' <summary>
    ''' Row type for the grid. Its property names must match the "FolioFiscal" and "Archivo" column
    ''' names used with SetRowCellValue and GetRowCellValue.
    ''' </summary>
    Public Class FacturaArchivo
        Public Property FolioFiscal As String
        Public Property Archivo As String
    End Class

    ''' <summary>
    ''' Returns a new empty list on every call. AllowNew = True is required for AddNewRow in
    ''' LoadFilesInGrid to add rows.
    ''' </summary>
    Public Function GridDataSource() As BindingList(Of FacturaArchivo)
        Dim ListaRegistros As New BindingList(Of FacturaArchivo) With {.AllowNew = True}
        Return ListaRegistros
    End Function
End Class
