' Captures the data for an internal cancellation of a tax document: a cancellation reason code, a
' replacement UUID when the code is "01", an internal cancellation folio and a comment. The caller
' sets gMaestraInfo, esConsulta, eEsCancelable and IsSustitucion before the form loads. On a valid
' save the form copies the fields into the public output properties and closes. In query mode it
' shows stored values read-only. The F4 key, a double-click or the editor button opens a help list
' of valid reason codes, and the bEnableEvents flag keeps these handlers from running inside each
' other.
Imports DevExpress.XtraBars
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.WinForms.eBook
Imports DevExpress.XtraEditors.Controls
Imports System.Text.RegularExpressions

Public Class InternalCancellationDataForm
    ''' <summary>
    ''' Looks up help entries whose Description is "AYUDA-MotivoCancelacionCFDIv4" and opens only
    ''' the first match, attached to the control that raised the event. If the lookup returns
    ''' Nothing or an empty list, nothing is shown and no error is raised.
    ''' </summary>
    Private Sub PerformMotivoCancelacionCFDIv4Help(ByVal sender As Object)

        Dim objHelp As New CLS_HELP
        Dim objHelpInfo As New CLS_TabEstInfo
        objHelpInfo.Description = "AYUDA-MotivoCancelacionCFDIv4"
        Dim lstHelpInfo As List(Of CLS_TabEstInfo) = objHelp.FindBy(objHelpInfo)

        If Not lstHelpInfo Is Nothing Then
            If lstHelpInfo.Count > 0 Then
                Dim objPerformHelp As New CLS_PERFORMHELP(sender, lstHelpInfo(0), False, "", 0)
                objPerformHelp.PerformHelp()
            End If
        End If

    End Sub
#Region " Properties "

    ''' <summary>
    ''' Read by Load for the uuid, Serie and Folio. When Save finds it is Nothing, it skips
    ''' validation and just closes.
    ''' </summary>
    Public Property gMaestraInfo As CLS_gMaestraInfo

    Public Property DocumentosRelacionados As List(Of CLS_gMaestraInfo)

    ''' <summary>
    ''' When True, Load fills the fields from the stored cancellation record and locks every editor
    ''' and the Save button.
    ''' </summary>
    Public Property esConsulta As Boolean

    Public Property eEsCancelable As Facturak.CLS_ComprobanteInfo.eEsCancelable

    ''' <summary>
    ''' These four outputs are assigned only after FormIsValid passes, so any other way of closing
    ''' leaves them with whatever values they had before.
    ''' </summary>
    Public Property motivoCancelacionSAT As String

    Public Property uuidSustitucionSAT As String

    Public Property folioCancelacionERP As String

    Public Property motivoCancelacionERP As String

    ''' <summary>
    ''' Either this flag or a NoCancelable status makes Load preselect reason "01".
    ''' </summary>
    Public Property IsSustitucion As Boolean

#End Region

#Region " Constructors "

    Public Sub New()

        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().

    End Sub

#End Region

    ''' <summary>
    ''' Never returns False: it returns True or throws, and the message says which rule failed.
    ''' Callers must treat an exception as "invalid".
    ''' </summary>
    Private Function FormIsValid() As Boolean
        Try

            'Motivo Cancelación
            If String.IsNullOrWhiteSpace(motivoCancelacionButtonEdit.Text) = True Then
                motivoCancelacionButtonEdit.Focus()
                Throw New Exception("El motivo cancelación no puede estar vacío.")
            End If

            ' This is an exact, case-sensitive text match, so " 01" or "1" is rejected even though
            ' "01" is allowed.
            If motivoCancelacionButtonEdit.Text <> "01" AndAlso motivoCancelacionButtonEdit.Text <> "02" AndAlso motivoCancelacionButtonEdit.Text <> "03" AndAlso motivoCancelacionButtonEdit.Text <> "04" Then
                motivoCancelacionButtonEdit.Focus()
                Throw New Exception("El motivo cancelación solo permite las claves de la ayuda, Presione <F4> para verla.")
            End If

            'Folio Sust
            If motivoCancelacionButtonEdit.Text = "01" AndAlso String.IsNullOrWhiteSpace(FolioSustitucionTextEdit.Text) = True Then
                motivoCancelacionButtonEdit.Focus()
                Throw New Exception("El UUID sustitución no puede estar vacío para el motivo cancelación con clave 01.")
            End If

            ' The trimmed text must be 36 characters laid out as hex groups of 8-4-4-4-12 with
            ' hyphens, in upper or lower case. For example, a value with groups of 8, 4, 4, 4 and
            ' 12 passes, while a value without hyphens fails.
            If motivoCancelacionButtonEdit.Text = "01" AndAlso Regex.IsMatch(FolioSustitucionTextEdit.Text.Trim, "^[a-f0-9A-F]{8}-[a-f0-9A-F]{4}-[a-f0-9A-F]{4}-[a-f0-9A-F]{4}-[a-f0-9A-F]{12}$") = False Then
                FolioSustitucionTextEdit.Focus()
                Throw New Exception("El UUID Sustitución no cumple con el patrón requerido.")
            End If

            'Folio SAP
            'El folio SAP debe venir del MSG_STATUS --> Cuando se ejecuta la carta de cancelación
            If String.IsNullOrWhiteSpace(FolioSAPTextEdit.Text) = True Then
                FolioSAPTextEdit.Focus()
                Throw New Exception("El Folio de cancelación Interna no puede estar vacío.")
            End If

            Return True

        Catch ex As Exception
            ' Adds a prefix to the inner message, so the user sees "SaveBarButtonItem_ItemClick:
            ' FormIsValid: <rule>".
            Throw New Exception(String.Format("FormIsValid: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' bExit starts True, so the form closes unless validation throws. In that case the error is
    ''' shown and the form stays open for correction.
    ''' </summary>
    Private Sub SaveBarButtonItem_ItemClick(sender As Object, e As ItemClickEventArgs) Handles SaveBarButtonItem.ItemClick
        If bEnableEvents = True Then
            bEnableEvents = False
            Me.Cursor = Cursors.WaitCursor
            Dim bExit As Boolean = True
            Try
                'Nueva captura
                If Not gMaestraInfo Is Nothing Then

                    If FormIsValid() Then
                        motivoCancelacionSAT = motivoCancelacionButtonEdit.Text
                        ' The UUID is stored trimmed, which matches the trimmed value the regex
                        ' checked.
                        uuidSustitucionSAT = FolioSustitucionTextEdit.Text.Trim
                        folioCancelacionERP = FolioSAPTextEdit.Text
                        motivoCancelacionERP = ComentarioTextEdit.Text
                    End If

                End If
            Catch ex As Exception
                MessageBox.Show(String.Format("SaveBarButtonItem_ItemClick: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                bExit = False
            Finally
                bEnableEvents = True
                Me.Cursor = Cursors.Default
                ' Runs in Finally after the flag and cursor are restored, so the form closes on
                ' both the success path and the Nothing path.
                If bExit Then Me.Close()
            End Try
        End If

    End Sub

    Private Sub InternalCancellationDataForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            Me.FormNameBarStaticItem.Caption = Me.Name
            ' In query mode, a missing record leaves the fields empty, but the fields are still
            ' locked.
            If esConsulta Then
                Dim objBAL As New Core.BusinessLayer.CLS_FacturasCancelacion_BAL
                Dim objInfo As New Core.EntityObjects.CLS_FacturasCancelacion_Info

                objInfo = objBAL.GetCancelacionInfo(gMaestraInfo.uuid)

                If Not objInfo Is Nothing Then
                    motivoCancelacionButtonEdit.Text = objInfo.MotivoCancelacionSAT
                    FolioSustitucionTextEdit.Text = objInfo.UUIDSustitucionSAT
                    FolioSAPTextEdit.Text = objInfo.FolioCancelacionERP
                    ComentarioTextEdit.Text = objInfo.MotivoCancelacionERP
                End If

                ' Disabling the editors also prevents the F4, double-click and button handlers
                ' from opening help in query mode.
                motivoCancelacionButtonEdit.Enabled = False
                FolioSustitucionTextEdit.Enabled = False
                FolioSAPTextEdit.Enabled = False
                ComentarioTextEdit.Enabled = False
                SaveBarButtonItem.Enabled = False
            End If

            ' Assigning "01" raises TextChanged, which makes the replacement UUID field visible.
            ' The user must still fill in that field before saving.
            If IsSustitucion OrElse eEsCancelable = Facturak.CLS_ComprobanteInfo.eEsCancelable.NoCancelable Then
                'Establecer el valor en el campo de LayoutControl y realizar refresh
                motivoCancelacionButtonEdit.Text = "01"
                MessageBox.Show($"El Comprobante Serie: {Me.gMaestraInfo.Serie} Folio: {Me.gMaestraInfo.Folio} tiene un estatus 'No Cancelable', por eso se seleccionó automáticamente el motivo cancelación '01'.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If

        Catch ex As Exception
            MessageBox.Show(String.Format("InternalCancellationDataForm_Load: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    ''' <summary>
    ''' Only F4 opens help. The Finally block always clears the status message and restores the
    ''' cursor, even for other keys.
    ''' </summary>
    Private Sub motivoCancelacionButtonEdit_KeyDown(sender As Object, e As KeyEventArgs) Handles motivoCancelacionButtonEdit.KeyDown
        If bEnableEvents = True Then
            bEnableEvents = False
            Try
                If e.KeyCode = Keys.F4 Then
                    PerformMotivoCancelacionCFDIv4Help(sender)
                End If
            Catch ex As Exception
                MessageBox.Show(String.Format("Error en la función motivoCancelacionbuttonEdit_KeyDown({0}): {1}", ex.TargetSite.Name, ex.Message), "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                SetProgramMessage("")
                Me.Cursor = Cursors.Default
                bEnableEvents = True
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The hint is shown while the reason editor has focus. Leave clears it.
    ''' </summary>
    Private Sub motivoCancelacionButtonEdit_Enter(sender As Object, e As EventArgs) Handles motivoCancelacionButtonEdit.Enter
        SetProgramMessage("<F4> Para ayuda de los motivos de cancelación.")
    End Sub

    Private Sub motivoCancelacionButtonEdit_DoubleClick(sender As Object, e As EventArgs) Handles motivoCancelacionButtonEdit.DoubleClick
        If bEnableEvents = True Then
            bEnableEvents = False
            Try
                PerformMotivoCancelacionCFDIv4Help(sender)
            Catch ex As Exception
                MessageBox.Show(String.Format("Error en la función motivoCancelacionButtonEdit_DoubleClick({0}): {1}", ex.TargetSite.Name, ex.Message), "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                SetProgramMessage("")
                Me.Cursor = Cursors.Default
                bEnableEvents = True
            End Try
        End If
    End Sub

    Private Sub motivoCancelacionButtonEdit_Leave(sender As Object, e As EventArgs) Handles motivoCancelacionButtonEdit.Leave
        SetProgramMessage("")
    End Sub

    ''' <summary>
    ''' Shows the replacement UUID item only for the exact text "01". Any other value, including an
    ''' empty one, hides it, which matches the rule in FormIsValid.
    ''' </summary>
    Private Sub motivoCancelacionButtonEdit_TextChanged(sender As Object, e As EventArgs) Handles motivoCancelacionButtonEdit.TextChanged
        If motivoCancelacionButtonEdit.Text = "01" Then
            FolioSustitucionLayoutControlItem.Visibility = DevExpress.XtraLayout.Utils.LayoutVisibility.Always

        Else
            FolioSustitucionLayoutControlItem.Visibility = DevExpress.XtraLayout.Utils.LayoutVisibility.Never
        End If

    End Sub

    ''' <summary>
    ''' The editor button uses the same guarded help path as the double-click and F4 handlers.
    ''' </summary>
    Private Sub motivoCancelacionButtonEdit_ButtonClick(sender As Object, e As ButtonPressedEventArgs) Handles motivoCancelacionButtonEdit.ButtonClick
        If bEnableEvents = True Then
            bEnableEvents = False
            Try
                PerformMotivoCancelacionCFDIv4Help(sender)
            Catch ex As Exception
                MessageBox.Show(String.Format("Error en la función motivoCancelacionButtonEdit_DoubleClick({0}): {1}", ex.TargetSite.Name, ex.Message), "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                SetProgramMessage("")
                Me.Cursor = Cursors.Default
                bEnableEvents = True
            End Try
        End If
    End Sub

End Class
