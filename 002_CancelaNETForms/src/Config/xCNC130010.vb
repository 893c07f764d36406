Imports LORVAVEX.MINETRA.Satelites.CancelaNET.EntityObjects

''' <summary>User classifications (option B): the documents of book ClasificacionUsuario (CLS_ClasificacionUsuario_Info), each with the users it groups.</summary>
Public Class xCNC130010
    Inherits ConfigRibbonForm

    Private Const BookName As String = "ClasificacionUsuario"
    Private ReadOnly ClassificationsGrid As DataGridView = NewGrid()
    Private ReadOnly UsersGrid As DataGridView = NewGrid()
    Private Classifications As ComponentModel.BindingList(Of CLS_ClasificacionUsuario_Info)
    Private ReadOnly Removed As New List(Of Integer)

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
        AddHandler ClassificationsGrid.UserDeletingRow, Sub(s, e) If TypeOf e.Row.DataBoundItem Is CLS_ClasificacionUsuario_Info Then Removed.Add(CType(e.Row.DataBoundItem, CLS_ClasificacionUsuario_Info).Id)
    End Sub

    Private Sub ShowUsers(sender As Object, e As EventArgs)
        Dim current = TryCast(ClassificationsGrid.CurrentRow?.DataBoundItem, CLS_ClasificacionUsuario_Info)
        If current IsNot Nothing AndAlso current.Usuarios Is Nothing Then current.Usuarios = New List(Of CLS_ClasificacionUsuario_Info.DetailsInfo)
        UsersGrid.DataSource = If(current Is Nothing, Nothing, New ComponentModel.BindingList(Of CLS_ClasificacionUsuario_Info.DetailsInfo)(current.Usuarios))
        If UsersGrid.Columns.Contains("Id") Then UsersGrid.Columns("Id").Visible = False
    End Sub

    Protected Overrides Sub LoadData()
        Removed.Clear()
        Dim details = Query(String.Format("SELECT idDet, NUM_DOC, Usuario_ FROM {0} ORDER BY idDet", DetailTable(BookName))).Rows.Cast(Of DataRow)()
        Dim list = Query(String.Format("SELECT NUM_DOC, Clave, Clasificacion FROM {0} WHERE NUM_DOC > 0 ORDER BY Clave", HeaderTable(BookName))).Rows.Cast(Of DataRow)().
            Select(Function(r) New CLS_ClasificacionUsuario_Info With {.Id = CInt(r("NUM_DOC")), .Clave = r("Clave").ToString(), .Clasificacion = r("Clasificacion").ToString(),
                   .Usuarios = details.Where(Function(d) CInt(d("NUM_DOC")) = CInt(r("NUM_DOC"))).Select(Function(d) New CLS_ClasificacionUsuario_Info.DetailsInfo With {.Id = CInt(d("idDet")), .Usuario_ = d("Usuario_").ToString()}).ToList()}).ToList()
        Classifications = New ComponentModel.BindingList(Of CLS_ClasificacionUsuario_Info)(list)
        ClassificationsGrid.DataSource = Classifications
        For Each hidden In {"Id", "Usuarios"}
            If ClassificationsGrid.Columns.Contains(hidden) Then ClassificationsGrid.Columns(hidden).Visible = False
        Next
        ShowUsers(Nothing, EventArgs.Empty)
    End Sub

    Protected Overrides Sub SaveData()
        For Each id In Removed.Where(Function(x) x > 0)
            DeleteDocument(BookName, id)
        Next
        For Each info In Classifications
            If String.IsNullOrWhiteSpace(info.Clave) Then Throw New Exception("Cada clasificación requiere una clave.")
            Dim values As New Dictionary(Of String, Object) From {{"Clave", info.Clave.Trim()}, {"Clasificacion", If(info.Clasificacion, "").Trim()}}
            If info.Id = 0 Then info.Id = InsertDocument(BookName, values) Else UpdateDocument(BookName, info.Id, values)
            Execute(String.Format("DELETE FROM {0} WHERE NUM_DOC = @id", DetailTable(BookName)), New Dictionary(Of String, Object) From {{"@id", info.Id}})
            For Each user In If(info.Usuarios, New List(Of CLS_ClasificacionUsuario_Info.DetailsInfo)).Where(Function(u) Not String.IsNullOrWhiteSpace(u.Usuario_))
                Execute(String.Format("INSERT INTO {0} (NUM_DOC, Usuario_) VALUES (@id, @usuario)", DetailTable(BookName)), New Dictionary(Of String, Object) From {{"@id", info.Id}, {"@usuario", user.Usuario_.Trim()}})
            Next
        Next
        LoadData()
    End Sub
End Class
