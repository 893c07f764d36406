Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Ribbon
Imports LORVAVEX.MINETRA.Satelites.CancelaNET.EntityObjects

''' <summary>
''' The plainest configuration screen of the module: the ribbon's "Guardar" and "Actualizar" over the
''' editors a screen puts in ClientPanel. Errors of either action are shown, not thrown.
''' </summary>
Public MustInherit Class ConfigRibbonForm
    Inherits LORVAVEX.MINETRA.WinForms.eBookGeneralRibbonForm

    Protected WithEvents SaveBarButtonItem As New BarButtonItem With {.Name = "SaveBarButtonItem", .Caption = "Guardar"}
    Protected WithEvents RefreshBarButtonItem As New BarButtonItem With {.Name = "RefreshBarButtonItem", .Caption = "Actualizar"}

    Protected Sub New(code As String, title As String, Optional saveCaption As String = "Guardar")
        Name = code
        Text = title
        SaveBarButtonItem.Caption = saveCaption
        Dim group As New RibbonPageGroup With {.Text = "General"}
        group.ItemLinks.Add(SaveBarButtonItem)
        group.ItemLinks.Add(RefreshBarButtonItem)
        Dim page As New RibbonPage With {.Text = title}
        page.Groups.Add(group)
        RibbonControl.Items.Add(SaveBarButtonItem)
        RibbonControl.Items.Add(RefreshBarButtonItem)
        RibbonControl.Pages.Add(page)
    End Sub

    Protected MustOverride Sub LoadData()
    Protected MustOverride Sub SaveData()

    ''' <summary>The cancellation settings of the project in force (ConfigCancelaNet\CancelacionConfig_{ProjectCode}.xml), created with the defaults when missing.</summary>
    Protected Shared ReadOnly Property ConfigFileName As String
        Get
            Return String.Format("CancelacionConfig_{0}.xml", LORVAVEX.PROCNASA.[GLOBAL].CONFIG.ProjectCode)
        End Get
    End Property

    Protected Shared Function LoadConfig() As CLS_CancelacionConfig_Info
        Return New CLS_CancelacionConfig_Info().LoadOrSaveFromFile(ConfigFileName)
    End Function

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        Perform(AddressOf LoadData, Nothing)
    End Sub

    Private Sub SaveBarButtonItem_ItemClick(sender As Object, e As ItemClickEventArgs) Handles SaveBarButtonItem.ItemClick
        Perform(AddressOf SaveData, "Proceso terminado correctamente.")
    End Sub

    Private Sub RefreshBarButtonItem_ItemClick(sender As Object, e As ItemClickEventArgs) Handles RefreshBarButtonItem.ItemClick
        Perform(AddressOf LoadData, Nothing)
    End Sub

    Private Sub Perform(action As Action, doneMessage As String)
        If Not bEnableEvents Then Return
        bEnableEvents = False
        Try
            Validate()
            action()
            If doneMessage IsNot Nothing Then
                SetProgramMessage(doneMessage)
                MessageBox.Show(doneMessage, "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex As Exception
            MessageBox.Show(String.Format("{0}: {1}", Name, ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            bEnableEvents = True
        End Try
    End Sub

    ''' <summary>
    ''' A grid of the named text columns, editable in place. Its rows are its own, not a bound list's: under Mono a grid
    ''' bound to a list ends the program or loses the values when the user adds a row. Mono also leaves the keyboard
    ''' elsewhere when the grid is clicked again after an edit, so a click gives it the focus.
    ''' </summary>
    Protected Shared Function NewGrid(ParamArray columns As String()) As DataGridView
        Dim grid As New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = True, .AllowUserToDeleteRows = True, .BackgroundColor = SystemColors.Window, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        For Each column In columns
            grid.Columns.Add(column, column)
        Next
        AddHandler grid.MouseDown, Sub() grid.Focus()
        Return grid
    End Function

    ''' <summary>The rows the user filled in, once the edit in progress is ended: neither the new row nor a row left blank.</summary>
    Protected Shared Function FilledRows(grid As DataGridView) As List(Of DataGridViewRow)
        grid.EndEdit()
        Return grid.Rows.Cast(Of DataGridViewRow)().Where(Function(r) Not r.IsNewRow AndAlso r.Cells.Cast(Of DataGridViewCell)().Any(Function(c) CellText(c) <> "")).ToList()
    End Function

    ''' <summary>The cell's value as trimmed text, "" when blank.</summary>
    Protected Shared Function CellText(cell As DataGridViewCell) As String
        Return Convert.ToString(cell.Value).Trim()
    End Function
End Class
