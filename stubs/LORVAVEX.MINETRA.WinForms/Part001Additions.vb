' Stand-in for the maker's eBook help window as part 001 calls it: CLS_PERFORMHELP lists the choices
' of a help of the catalogue (CLS_HELP) and writes the key chosen into the control that asked.
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects

Namespace LORVAVEX.MINETRA.WinForms.eBook
    Public Class CLS_PERFORMHELP
        Private ReadOnly m_Sender As Object
        Private ReadOnly m_Help As CLS_TabEstInfo

        Public Sub New(sender As Object, help As CLS_TabEstInfo, multiSelect As Boolean, filter As String, bookId As Integer)
            m_Sender = sender
            m_Help = help
        End Sub

        ''' <summary>Shows the choices; the chosen row's key column becomes the sender's text. Returns the key, or Nothing when cancelled.</summary>
        Public Function PerformHelp() As String
            Dim choices = New CLS_HELP().GetChoices(m_Help)
            Using form As New Form With {.Text = m_Help.Description, .StartPosition = FormStartPosition.CenterParent, .Size = New Size(520, 360)}
                Dim grid As New DataGridView With {.Dock = DockStyle.Fill, .DataSource = choices, .ReadOnly = True, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False, .AllowUserToAddRows = False}
                Dim ok As New Button With {.Text = "Aceptar", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.OK}
                form.Controls.Add(grid)
                form.Controls.Add(ok)
                form.AcceptButton = ok
                AddHandler grid.CellDoubleClick, Sub() form.DialogResult = DialogResult.OK
                If form.ShowDialog() <> DialogResult.OK OrElse grid.CurrentRow Is Nothing Then Return Nothing
                Dim key = Convert.ToString(CType(grid.CurrentRow.DataBoundItem, DataRowView)(m_Help.KeyField))
                Dim control = TryCast(m_Sender, Control)
                If control IsNot Nothing Then control.Text = key
                Return key
            End Using
        End Function
    End Class
End Namespace
