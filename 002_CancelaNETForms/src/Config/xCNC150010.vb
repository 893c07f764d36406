Imports LORVAVEX.MINETRA.Satelites.CancelaNET.BusinessLayer

''' <summary>Custom web services configuration (option WSCP): the documents of book WebServiceConfig, a key and its address each.</summary>
Public Class xCNC150010
    Inherits ConfigRibbonForm

    Private Shared ReadOnly BookName As String = New CLS_WebServiceConfig_BAL().GetBookStructure(New CLS_Cancelacion_CHK().GetAssemblyName()).Book.Name
    Private ReadOnly ServicesGrid As DataGridView = NewGrid("NUM_DOC", "Clave", "Url")
    Private Services As DataTable

    Public Sub New()
        MyBase.New("xCNC150010", "Servicios web personalizados")
        ClientPanel.Controls.Add(ServicesGrid)
        ServicesGrid.Columns("NUM_DOC").ReadOnly = True
    End Sub

    Protected Overrides Sub LoadData()
        Services = Query(String.Format("SELECT NUM_DOC, Clave, Url FROM {0} WHERE NUM_DOC > 0 ORDER BY NUM_DOC", HeaderTable(BookName)))
        ServicesGrid.Rows.Clear()
        For Each row As DataRow In Services.Rows
            ServicesGrid.Rows.Add(row.ItemArray)
        Next
    End Sub

    ''' <summary>Checks every service before writing any: the ones removed from the grid are deleted, new rows inserted, the others updated.</summary>
    Protected Overrides Sub SaveData()
        Dim rows = FilledRows(ServicesGrid)
        If rows.Any(Function(r) CellText(r.Cells("Clave")) = "") Then Throw New Exception("Cada servicio requiere una clave.")
        For Each row As DataRow In Services.Rows
            If Not rows.Any(Function(r) CellText(r.Cells("NUM_DOC")) = row("NUM_DOC").ToString()) Then DeleteDocument(BookName, CInt(row("NUM_DOC")))
        Next
        For Each row In rows
            Dim values As New Dictionary(Of String, Object) From {{"Clave", CellText(row.Cells("Clave"))}, {"Url", CellText(row.Cells("Url"))}}
            If CellText(row.Cells("NUM_DOC")) = "" Then InsertDocument(BookName, values) Else UpdateDocument(BookName, CInt(row.Cells("NUM_DOC").Value), values)
        Next
        LoadData()
    End Sub
End Class
