Imports LORVAVEX.MINETRA.Satelites.CancelaNET.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.CancelaNET.EntityObjects

''' <summary>User classifications (option B): the documents of book ClasificacionUsuario (CLS_ClasificacionUsuario_Info), each with the users it groups.</summary>
Public Class xCNC130010
    Inherits ConfigRibbonForm

    Private Shared ReadOnly BookName As String = New CLS_ClasificacionUsuario_BAL().GetBookStructure(New CLS_Cancelacion_CHK().GetAssemblyName()).Book.Name
    Private ReadOnly ClassificationsGrid As DataGridView = NewGrid("Clave", "Clasificacion")
    Private ReadOnly UsersGrid As DataGridView = NewGrid("Usuario_")
    Private Classifications As List(Of CLS_ClasificacionUsuario_Info)
    ''' <summary>The row of the classification whose users UsersGrid shows; the row's Tag is its CLS_ClasificacionUsuario_Info.</summary>
    Private UsersRow As DataGridViewRow

    Public Sub New()
        MyBase.New("xCNC130010", "Clasificación de usuarios")
        Dim split As New SplitContainer With {.Dock = DockStyle.Fill, .SplitterDistance = 420}
        Dim classBox As New GroupBox With {.Text = "Clasificaciones", .Dock = DockStyle.Fill}
        classBox.Controls.Add(ClassificationsGrid)
        Dim usersBox As New GroupBox With {.Text = "Usuarios de la clasificación", .Dock = DockStyle.Fill}
        usersBox.Controls.Add(UsersGrid)
        split.Panel1.Controls.Add(classBox)
        split.Panel2.Controls.Add(usersBox)
        ClientPanel.Controls.Add(split)
        AddHandler ClassificationsGrid.CurrentCellChanged, AddressOf ShowUsers
    End Sub

    ''' <summary>The classification of the row; a new row gets a new one.</summary>
    Private Shared Function ClassificationOf(row As DataGridViewRow) As CLS_ClasificacionUsuario_Info
        If row.Tag Is Nothing Then row.Tag = New CLS_ClasificacionUsuario_Info With {.Usuarios = New List(Of CLS_ClasificacionUsuario_Info.DetailsInfo)}
        Return CType(row.Tag, CLS_ClasificacionUsuario_Info)
    End Function

    ''' <summary>Keeps the users shown as those of their classification.</summary>
    Private Sub KeepUsers()
        If UsersRow IsNot Nothing Then ClassificationOf(UsersRow).Usuarios = FilledRows(UsersGrid).Select(Function(r) New CLS_ClasificacionUsuario_Info.DetailsInfo With {.Usuario_ = CellText(r.Cells("Usuario_"))}).ToList()
    End Sub

    Private Sub ShowUsers(sender As Object, e As EventArgs)
        If bEnableEvents Then KeepUsers()
        UsersRow = ClassificationsGrid.CurrentRow
        UsersGrid.Rows.Clear()
        If UsersRow Is Nothing Then Return
        For Each user In ClassificationOf(UsersRow).Usuarios
            UsersGrid.Rows.Add(user.Usuario_)
        Next
    End Sub

    Protected Overrides Sub LoadData()
        Dim details = Query(String.Format("SELECT idDet, NUM_DOC, Usuario_ FROM {0} ORDER BY idDet", DetailTable(BookName))).Rows.Cast(Of DataRow)()
        Classifications = Query(String.Format("SELECT NUM_DOC, Clave, Clasificacion FROM {0} WHERE NUM_DOC > 0 ORDER BY Clave", HeaderTable(BookName))).Rows.Cast(Of DataRow)().
            Select(Function(r) New CLS_ClasificacionUsuario_Info With {.Id = CInt(r("NUM_DOC")), .Clave = r("Clave").ToString(), .Clasificacion = r("Clasificacion").ToString(),
                   .Usuarios = details.Where(Function(d) CInt(d("NUM_DOC")) = CInt(r("NUM_DOC"))).Select(Function(d) New CLS_ClasificacionUsuario_Info.DetailsInfo With {.Id = CInt(d("idDet")), .Usuario_ = d("Usuario_").ToString()}).ToList()}).ToList()
        UsersRow = Nothing
        ClassificationsGrid.Rows.Clear()
        For Each info In Classifications
            ClassificationsGrid.Rows(ClassificationsGrid.Rows.Add(info.Clave, info.Clasificacion)).Tag = info
        Next
        ShowUsers(Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>Checks every classification before writing any: the ones removed from the grid are deleted, the others written with their users.</summary>
    Protected Overrides Sub SaveData()
        KeepUsers()
        Dim rows = FilledRows(ClassificationsGrid)
        If rows.Any(Function(r) CellText(r.Cells("Clave")) = "") Then Throw New Exception("Cada clasificación requiere una clave.")
        For Each removed In Classifications.Except(rows.Select(Function(r) ClassificationOf(r)))
            DeleteDocument(BookName, removed.Id)
        Next
        For Each row In rows
            Dim info = ClassificationOf(row)
            Dim values As New Dictionary(Of String, Object) From {{"Clave", CellText(row.Cells("Clave"))}, {"Clasificacion", CellText(row.Cells("Clasificacion"))}}
            If info.Id = 0 Then info.Id = InsertDocument(BookName, values) Else UpdateDocument(BookName, info.Id, values)
            Execute(String.Format("DELETE FROM {0} WHERE NUM_DOC = @id", DetailTable(BookName)), New Dictionary(Of String, Object) From {{"@id", info.Id}})
            For Each user In If(info.Usuarios, New List(Of CLS_ClasificacionUsuario_Info.DetailsInfo)).Where(Function(u) Not String.IsNullOrWhiteSpace(u.Usuario_))
                Execute(String.Format("INSERT INTO {0} (NUM_DOC, Usuario_) VALUES (@id, @usuario)", DetailTable(BookName)), New Dictionary(Of String, Object) From {{"@id", info.Id}, {"@usuario", user.Usuario_.Trim()}})
            Next
        Next
        LoadData()
    End Sub
End Class
