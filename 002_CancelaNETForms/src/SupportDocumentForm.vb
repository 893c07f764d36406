' Shows the support documents linked to one voucher UUID in a grid and lets the user add, edit,
' delete and download them. The Load handler creates the business-layer object and fills the grid
' through LoadSupportsDocuments. Each change handler calls that method again after a successful
' operation. Every handler checks and clears bEnableEvents on entry and restores it in Finally, so
' clicks during a running operation are ignored. Errors are caught in each handler and shown in a
' message box prefixed with that handler's name.
Imports LORVAVEX.MINETRA.Satelites.CancelaNET

''' <summary>
''' Documentos de Soporte
''' </summary>
Public Class SupportDocumentForm
    ''' <summary>
    ''' Created in the Load handler and then used by the loader and by the delete and download
    ''' handlers; it stays Nothing until Load has run.
    ''' </summary>
    Dim SupportDocumentBAL As BusinessLayer.CLS_SupportDocument_BAL

    ''' <summary>
    ''' Permite obtener o establecer el UUID
    ''' </summary>
    Public Property UUID As String

    ''' <summary>
    ''' Queries the business layer with a filter holding only the UUID and binds the returned list
    ''' to the grid. An empty or Nothing UUID raises an error before any query. Failures are
    ''' rethrown with the method name prefixed, so a load error appears as
    ''' "SupportDocumentForm_Load: LoadSupportsDocuments: &lt;message&gt;" in the caller's message
    ''' box.
    ''' </summary>
    Private Sub LoadSupportsDocuments()
        Try
            If String.IsNullOrEmpty(UUID) Then Throw New Exception("Se debe especificar el UUID del comprobante del cual desplegar sus documentos")
            Dim SupportDocumentFilters As New EntityObjects.CLS_SupportDocument_Info With {.UUID = Me.UUID}
            Dim ListSupportDocument As List(Of EntityObjects.CLS_SupportDocument_Info) = SupportDocumentBAL.FindBy(SupportDocumentFilters)
            SupportDocumentGridControl.DataSource = ListSupportDocument
            ' Makes the grid re-read its data source, so a reload after add, edit or delete shows
            ' the current rows.
            SupportDocumentGridControl.RefreshDataSource()
        Catch ex As Exception
            Throw New Exception(String.Format("LoadSupportsDocuments: {0}", ex.Message))
        End Try
    End Sub

    Private Sub SupportDocumentForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' bStart is cleared on entry and set back in Finally, so a Load event raised while this
        ' block runs does not start a second load.
        If bStart Then
            bStart = False
            If bEnableEvents Then
                Try
                    bEnableEvents = False
                    Me.Cursor = Cursors.WaitCursor
                    Me.FormNameBarStaticItem.Caption = Me.Name
                    Me.SetProgramMessage("Obteniendo informacion de los documentos de soporte")

                    ' Must be created before LoadSupportsDocuments below, because that method
                    ' calls FindBy on it.
                    SupportDocumentBAL = New BusinessLayer.CLS_SupportDocument_BAL

                    'Mostramos el panel de filtro
                    Me.SupportDocumentGridView.ShowFindPanel()

                    LoadSupportsDocuments()
                Catch ex As Exception
                    MessageBox.Show("SupportDocumentForm_Load: " & ex.Message, "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Finally
                    ' Flags, status message and cursor are reset whether loading succeeded or
                    ' failed, so the buttons still work after an error.
                    bStart = True
                    bEnableEvents = True
                    Me.SetProgramMessage("")
                    Me.Cursor = Cursors.Default
                End Try
            End If
        End If

    End Sub

    Private Sub AgregarBarButton_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles AgregarBarButton.ItemClick
        If Not bEnableEvents Then Exit Sub

        bEnableEvents = False
        Me.Cursor = Cursors.WaitCursor
        Try
            ' The add dialog gets the same UUID. The grid is reloaded only when the dialog closes
            ' with OK, and Using disposes the dialog afterwards.
            Using SupportDocumentDialog As New AddSupportDocumentForm
                SupportDocumentDialog.UUID = Me.UUID
                If SupportDocumentDialog.ShowDialog = Windows.Forms.DialogResult.OK Then
                    LoadSupportsDocuments()
                End If
            End Using
        Catch ex As Exception
            MessageBox.Show("AgregarBarButton_ItemClick: " & ex.Message, "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            bEnableEvents = True
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub EditarBarButton_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles EditarBarButton.ItemClick
        If Not bEnableEvents Then Exit Sub

        bEnableEvents = False
        Me.Cursor = Cursors.WaitCursor
        Try
            Dim SupportDocument = SupportDocumentGridView.GetFocusedRow

            ' Exit Sub inside Try still runs Finally, so the flags and cursor are restored when no
            ' row is focused.
            If SupportDocument Is Nothing Then Exit Sub

            Using SupportDocumentDialog As New AddSupportDocumentForm
                SupportDocumentDialog.UUID = Me.UUID
                ' The focused row object is handed to the dialog together with the UUID. As with
                ' adding, a reload follows only on OK.
                SupportDocumentDialog.SupportDocumentInfo = SupportDocumentGridView.GetFocusedRow
                If SupportDocumentDialog.ShowDialog = Windows.Forms.DialogResult.OK Then
                    LoadSupportsDocuments()
                End If
            End Using
        Catch ex As Exception
            MessageBox.Show("EditarBarButton_ItemClick : " & ex.Message, "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            bEnableEvents = True
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub EliminarBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles EliminarBarButtonItem.ItemClick
        If Not bEnableEvents Then Exit Sub

        bEnableEvents = False
        Me.Cursor = Cursors.WaitCursor
        Try
            Dim SupportDocument As EntityObjects.CLS_SupportDocument_Info = Me.SupportDocumentGridView.GetFocusedRow
            If SupportDocument Is Nothing Then Exit Sub

            ' Deletion uses the record's Id and happens only after Yes. The grid is reloaded
            ' before the success message, so the removed row is already gone when the message
            ' appears.
            If MessageBox.Show("¿Realmente desea eliminar el documento?", "Confirmación", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                SupportDocumentBAL.Delete(SupportDocument.Id)
                LoadSupportsDocuments()
                MessageBox.Show("Registro Eliminado Correctamente", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If

        Catch ex As Exception
            MessageBox.Show("EliminarBarButtonItem_ItemClick : " & ex.Message, "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            bEnableEvents = True
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub DescargarBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles DescargarBarButtonItem.ItemClick
        If Not bEnableEvents Then Exit Sub
        bEnableEvents = False
        Me.Cursor = Cursors.WaitCursor
        Try
            Dim SupportDocument As EntityObjects.CLS_SupportDocument_Info = Me.SupportDocumentGridView.GetFocusedRow
            If SupportDocument Is Nothing Then Exit Sub
            ' Document holds the stored document as a string. An empty value is reported as an
            ' error instead of opening the save dialog.
            Dim SupportDocumentFileBytes As String = SupportDocument.Document
            If String.IsNullOrEmpty(SupportDocumentFileBytes) Then Throw New Exception("El registro seleccionado no contiene un documento cargado")
            ' The suggested file name is derived by the business layer from the document string.
            ' The dialog's title and filter are set again on every click because SaveFileDialog1
            ' is reused.
            Dim SupportDocumentFileName As String = SupportDocumentBAL.GetFileName(SupportDocumentFileBytes)
            SaveFileDialog1.Title = "Guardar"
            SaveFileDialog1.FileName = $"{SupportDocumentFileName}"
            SaveFileDialog1.Filter = "Todos los archivos (*.*)|*.*"

            If SaveFileDialog1.ShowDialog() = DialogResult.OK Then
                ' The file is fetched by record Id and written to the path chosen in the dialog.
                ' Cancelling the dialog skips this step and shows no message.
                SupportDocumentBAL.DownloadFile(SupportDocument.Id, SaveFileDialog1.FileName)
                MessageBox.Show("Archivo descargado exitosamente", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)

            End If

        Catch ex As Exception
            MessageBox.Show("DescargarBarButtonItem_ItemClick : " & ex.Message, "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            bEnableEvents = True
            Me.Cursor = Cursors.Default
        End Try
    End Sub
End Class
