' Part 002's configuration screens through their own load and save (what "Actualizar" and "Guardar" run), with
' a fresh data folder as the working folder, where the screens keep their settings file.
Imports System.Reflection
Imports CancelaNET.Forms
Imports LORVAVEX.MINETRA.Satelites.CancelaNET.EntityObjects
Imports Xunit

Public Class ConfigScreensTests
    Implements IDisposable

    Private ReadOnly PreviousFolder As String = Environment.CurrentDirectory

    Public Sub New()
        Environment.CurrentDirectory = NewDataFolder()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.CurrentDirectory = PreviousFolder
    End Sub

    ''' <summary>Runs the screen's LoadData or SaveData, throwing what it throws.</summary>
    Private Shared Sub Run(screen As Form, method As String)
        Try
            screen.GetType().GetMethod(method, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(screen, Nothing)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Sub

    Private Shared Function Grid(screen As Form, column As String) As DataGridView
        Return MenuOptionTests.Descendants(screen).OfType(Of DataGridView)().First(Function(g) g.Columns.Contains(column))
    End Function

    ''' <summary>The grid's rows as shown, cells joined by "|", the new row left out.</summary>
    Private Shared Function Shown(grid As DataGridView) As String()
        Return grid.Rows.Cast(Of DataGridViewRow)().Where(Function(r) Not r.IsNewRow).Select(Function(r) String.Join("|", r.Cells.Cast(Of DataGridViewCell)().Select(Function(c) c.Value))).ToArray()
    End Function

    <Fact>
    Public Sub Cfgaa_SavesTheHoursTypedButNotABlankRow()
        Dim screen As New xCNC100110
        Run(screen, "LoadData")
        Grid(screen, "Hour").Rows.Add("20")
        Grid(screen, "Hour").Rows.Add()
        Grid(screen, "Hour").Rows.Add("8")
        Run(screen, "SaveData")

        Dim reopened As New xCNC100110
        Run(reopened, "LoadData")
        Assert.Equal({"8", "20"}, Shown(Grid(reopened, "Hour")))
    End Sub

    <Fact>
    Public Sub B_RefusesAClassificationWithoutClaveBeforeWritingAny()
        Dim screen As New xCNC130010
        Run(screen, "LoadData")
        Grid(screen, "Clave").Rows.Add("ADM", "Administradores")
        Grid(screen, "Clave").Rows.Add("", "Sin clave")
        Assert.Equal("Cada clasificación requiere una clave.", Assert.Throws(Of Exception)(Sub() Run(screen, "SaveData")).Message)
        Assert.Equal(0L, Query("SELECT COUNT(*) FROM ClasificacionUsuario").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub Wscp_AddsAServiceAndGoesOnAfterTheSave()
        Dim screen As New xCNC150010
        Run(screen, "LoadData")
        Dim services = Grid(screen, "Url")
        services.Rows.Add(Nothing, "TIMBRADO", "https://pac.example/t")
        services.Rows.Add(Nothing, "CANCELA", "https://pac.example/c")
        Run(screen, "SaveData")
        Assert.Equal({"1|TIMBRADO|https://pac.example/t", "2|CANCELA|https://pac.example/c"}, Shown(services))

        services.Rows.RemoveAt(0)
        services.Rows(0).Cells("Url").Value = "https://pac.example/c2"
        Run(screen, "SaveData")
        Assert.Equal({"2|CANCELA|https://pac.example/c2"}, Query("SELECT NUM_DOC, Clave, Url FROM WebServiceConfig").Rows.Cast(Of DataRow)().Select(Function(r) String.Join("|", r.ItemArray)))
    End Sub

    <Fact>
    Public Sub A_SavesTheProjectsTheMonitorReads()
        Dim screen As New xCNC140010
        Run(screen, "LoadData")
        Grid(screen, "RFC").Rows.Add("EKU9003173C9", "1")
        Grid(screen, "RFC").Rows.Add("AAA010101AAA", "2")
        Run(screen, "SaveData")

        Dim monitor As New CancelacionMonitorForm
        monitor.LoadXMLConfig()
        Dim read = CType(GetType(CancelacionMonitorForm).GetField("CancelacionConfigInfo", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(monitor), CLS_CancelacionConfig_Info)
        Assert.Equal({"EKU9003173C9", "AAA010101AAA"}, read.ProjectsConfig.Select(Function(p) p.RFC))
    End Sub
End Class
