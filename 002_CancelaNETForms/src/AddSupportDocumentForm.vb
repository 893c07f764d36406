' A dialog for adding or editing one support document record. On load it either creates an empty
' info object (add mode) or fills the controls from the one the caller assigned (edit mode).
' Clicking the document editor opens a file dialog and stores the chosen path. Saving checks that
' a path is set, copies the controls and UUID into the info object, and saves it to get an id. It
' then uploads the file under that id and closes with OK. Each handler clears bEnableEvents while
' it runs, so nested events exit early.
Imports LORVAVEX.MINETRA.Satelites.CancelaNET.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.CancelaNET.BusinessLayer
Imports LORVAVEX.MINETRA.WinForms.Common.Classes
Imports DevExpress.XtraBars

Public Class AddSupportDocumentForm
    Private SupportDocumentBAL As CLS_SupportDocument_BAL
    Public Property UUID As String
    ''' <summary>
    ''' Assign this before the form loads to open it in edit mode; if it is left as Nothing, the
    ''' load handler creates a new one.
    ''' </summary>
    Public Property SupportDocumentInfo As CLS_SupportDocument_Info

    Public Sub SetDataToControls()
        DocumentButtonEdit.Text = SupportDocumentInfo.Document
        DescripcionMemoEdit.Text = SupportDocumentInfo.Description
    End Sub

    ''' <summary>
    ''' A failed check throws after moving focus to the empty field, so this never returns False;
    ''' the caller's catch shows the message.
    ''' </summary>
    Private Function ConfigurationIsValid() As Boolean
        Try
            If String.IsNullOrEmpty(DocumentButtonEdit.Text) Then
                DocumentButtonEdit.Focus()
                Throw New Exception("El campo Documento es obligatorio")
            End If
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Private Sub GetDataOfControls()
        With SupportDocumentInfo
            ' The UUID is taken from the form's own property, so the caller must set it before
            ' saving; it overwrites whatever UUID the info object held.
            .UUID = UUID
            .Document = CStr(DocumentButtonEdit.EditValue)
            .Description = DescripcionMemoEdit.Text
        End With
    End Sub

    Private Sub AddSupportDocumentForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If Not bStart Then Exit Sub
        bStart = False
        If Not bEnableEvents Then Exit Sub
        bEnableEvents = False

        SetProgramMessage("Obteniendo información...")
        FormNameBarStaticItem.Caption = Me.Name
        Cursor = Cursors.WaitCursor

        Try
            SupportDocumentBAL = New CLS_SupportDocument_BAL

            If SupportDocumentInfo Is Nothing Then
                SupportDocumentInfo = New CLS_SupportDocument_Info
                Me.Text = "Agregar nuevo documento de soporte"
            Else
                SetDataToControls()
                Me.Text = "Editar documento de soporte"
            End If


        Catch ex As Exception
            MessageBox.Show("xCNP160010_Load : " & ex.Message, "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            bStart = True
            bEnableEvents = True
            Cursor = Cursors.Default
            SetProgramMessage("")
        End Try
    End Sub

    Private Sub SaveBarButtonItem_ItemClick(sender As Object, e As ItemClickEventArgs) Handles SaveBarButtonItem.ItemClick
        If Not bEnableEvents Then Exit Sub
        bEnableEvents = False
        Cursor = Cursors.WaitCursor
        SetProgramMessage("Guardando Información...")

        Try
            If ConfigurationIsValid() Then
                GetDataOfControls()
                ' Save must run first because the upload is keyed by the id it returns; if the
                ' upload throws, the record stays saved and the form stays open.
                Dim SupportDocumentId As Integer = SupportDocumentBAL.Save(SupportDocumentInfo)
                SupportDocumentBAL.UploadFile(SupportDocumentId, SupportDocumentInfo.Document)
                MessageBox.Show("Información almacenada correctamente.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                DialogResult = DialogResult.OK
                Me.Close()
            End If
        Catch ex As Exception
            MessageBox.Show("SaveBarButtonItem_ItemClick :" & ex.Message, "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            bEnableEvents = True
            SetProgramMessage("")
            Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub DocumentButtonEdit_Click(sender As Object, e As EventArgs) Handles DocumentButtonEdit.Click
        If Not bEnableEvents Then Exit Sub
        bEnableEvents = False
        Cursor = Cursors.WaitCursor
        Try
            ' The returned path becomes the document value that save later uploads.
            DocumentButtonEdit.EditValue = LORVAVEX.PROCNASA.BusinessLayer.CLS_FileAccess.PerformOpenFileDialog("Seleccione un archivo para usarlo como soporte documental", "Todos los archivos (*.*)|*.*", "*.*")
        Catch ex As Exception
            MessageBox.Show("DocumentButtonEdit_Click: " & ex.Message, "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            bEnableEvents = True
            Cursor = Cursors.Default
        End Try
    End Sub

End Class
