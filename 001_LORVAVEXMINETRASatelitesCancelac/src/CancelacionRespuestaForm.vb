''' <summary>
''' Confirms the answer (acceptance or rejection) to a supplier's cancellation request: shows the
''' question, lets the user correct the supplier's e-mail and write the comments sent with the
''' answer. "Sí" closes with DialogResult.Yes, "No" with DialogResult.No.
''' </summary>
Public Class CancelacionRespuestaForm
    Inherits System.Windows.Forms.Form

    Private ReadOnly QuestionLabel As New Label With {.Dock = DockStyle.Top, .Height = 48, .Padding = New Padding(8)}
    Private ReadOnly EmailTextBox As New TextBox With {.Dock = DockStyle.Top}
    Private ReadOnly CommentsTextBox As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ScrollBars = ScrollBars.Vertical}

    Public Sub New()
        Text = "Respuesta de cancelación"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MinimizeBox = False
        MaximizeBox = False
        ClientSize = New Size(480, 260)
        Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 40, .FlowDirection = FlowDirection.RightToLeft}
        Dim noButton As New Button With {.Text = "No", .DialogResult = DialogResult.No}
        Dim yesButton As New Button With {.Text = "Sí", .DialogResult = DialogResult.Yes}
        buttons.Controls.AddRange({noButton, yesButton})
        Controls.Add(CommentsTextBox)
        Controls.Add(New Label With {.Dock = DockStyle.Top, .Height = 20, .Text = "Comentarios:"})
        Controls.Add(EmailTextBox)
        Controls.Add(New Label With {.Dock = DockStyle.Top, .Height = 20, .Text = "Correo del proveedor:"})
        Controls.Add(QuestionLabel)
        Controls.Add(buttons)
        AcceptButton = yesButton
        CancelButton = noButton
    End Sub

    Public Property QuestionMssg As String
        Get
            Return QuestionLabel.Text
        End Get
        Set(value As String)
            QuestionLabel.Text = value
        End Set
    End Property

    Public Property Email As String
        Get
            Return EmailTextBox.Text.Trim()
        End Get
        Set(value As String)
            EmailTextBox.Text = value
        End Set
    End Property

    Public ReadOnly Property Comments As String
        Get
            Return CommentsTextBox.Text
        End Get
    End Property
End Class
