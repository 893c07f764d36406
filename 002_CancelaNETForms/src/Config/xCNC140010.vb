Imports LORVAVEX.MINETRA.Satelites.CancelaNET.EntityObjects

''' <summary>General configuration of the cancellations (option A): the general, e-mail and projects sections of CLS_CancelacionConfig_Info.</summary>
Public Class xCNC140010
    Inherits ConfigRibbonForm

    Private Config As CLS_CancelacionConfig_Info
    Private ReadOnly GeneralPropertyGrid As New PropertyGrid With {.Dock = DockStyle.Fill, .ToolbarVisible = False, .PropertySort = PropertySort.Alphabetical}
    Private ReadOnly EmailPropertyGrid As New PropertyGrid With {.Dock = DockStyle.Fill, .ToolbarVisible = False, .PropertySort = PropertySort.Alphabetical}
    Private ReadOnly ProjectsGrid As DataGridView = NewGrid("RFC", "ProjectId")

    Public Sub New()
        MyBase.New("xCNC140010", "Configuración general")
        Dim tabs As New TabControl With {.Dock = DockStyle.Fill}
        For Each section In {Tuple.Create("General", CType(GeneralPropertyGrid, Control)), Tuple.Create("Correo", CType(EmailPropertyGrid, Control)), Tuple.Create("Proyectos", CType(ProjectsGrid, Control))}
            Dim page As New TabPage(section.Item1)
            page.Controls.Add(section.Item2)
            tabs.TabPages.Add(page)
        Next
        ClientPanel.Controls.Add(tabs)
    End Sub

    Protected Overrides Sub LoadData()
        Config = LoadConfig()
        GeneralPropertyGrid.SelectedObject = Config.GeneralConfig
        EmailPropertyGrid.SelectedObject = Config.EmailConfig
        ProjectsGrid.Rows.Clear()
        For Each project In Config.ProjectsConfig
            ProjectsGrid.Rows.Add(project.RFC, project.ProjectId)
        Next
    End Sub

    Protected Overrides Sub SaveData()
        Config.ProjectsConfig = FilledRows(ProjectsGrid).Where(Function(r) CellText(r.Cells("RFC")) <> "").Select(Function(r) New CancelacionConfigProjectsConfig With {.RFC = CellText(r.Cells("RFC")), .ProjectId = CInt(Val(CellText(r.Cells("ProjectId"))))}).ToList()
        Config.SaveToFile(ConfigFileName)
        LoadData()
    End Sub
End Class
