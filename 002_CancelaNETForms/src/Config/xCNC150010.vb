''' <summary>Custom web services configuration (option WSCP): the documents of book WebServiceConfig, a key and its address each.</summary>
Public Class xCNC150010
    Inherits ConfigRibbonForm

    Private Const BookName As String = "WebServiceConfig"
    Private ReadOnly ServicesGrid As DataGridView = NewGrid()
    Private Services As DataTable

    Public Sub New()
        MyBase.New("xCNC150010", "Servicios web personalizados")
        ClientPanel.Controls.Add(ServicesGrid)
    End Sub

    Protected Overrides Sub LoadData()
        Services = Query(String.Format("SELECT NUM_DOC, Clave, Url FROM {0} WHERE NUM_DOC > 0 ORDER BY NUM_DOC", HeaderTable(BookName)))
        ServicesGrid.DataSource = Services
        ServicesGrid.Columns("NUM_DOC").ReadOnly = True
    End Sub

    Protected Overrides Sub SaveData()
        For Each row As DataRow In Services.Rows
            Select Case row.RowState
                Case DataRowState.Deleted
                    DeleteDocument(BookName, CInt(row("NUM_DOC", DataRowVersion.Original)))
                Case DataRowState.Added
                    If String.IsNullOrWhiteSpace(row("Clave").ToString()) Then Throw New Exception("Cada servicio requiere una clave.")
                    InsertDocument(BookName, New Dictionary(Of String, Object) From {{"Clave", row("Clave").ToString().Trim()}, {"Url", row("Url").ToString().Trim()}})
                Case DataRowState.Modified
                    UpdateDocument(BookName, CInt(row("NUM_DOC")), New Dictionary(Of String, Object) From {{"Clave", row("Clave").ToString().Trim()}, {"Url", row("Url").ToString().Trim()}})
            End Select
        Next
        LoadData()
    End Sub
End Class
