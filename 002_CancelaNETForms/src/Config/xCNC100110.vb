Imports LORVAVEX.MINETRA.Satelites.CancelaNET.EntityObjects

''' <summary>Automatic cancellations configuration (option CFGAA): the automatic-run settings of the general section and the daily hours of the run.</summary>
Public Class xCNC100110
    Inherits ConfigRibbonForm

    Private Config As CLS_CancelacionConfig_Info
    Private ReadOnly AutomaticCheckBox As New CheckBox With {.Text = "Cancelaciones automáticas habilitadas", .AutoSize = True}
    Private ReadOnly Numbers As New Dictionary(Of String, NumericUpDown)
    Private ReadOnly HoursGrid As DataGridView = NewGrid("Hour")

    Public Sub New()
        MyBase.New("xCNC100110", "Cancelaciones automáticas")
        Dim editors As New TableLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True, .ColumnCount = 2, .Padding = New Padding(8)}
        editors.Controls.Add(AutomaticCheckBox)
        editors.SetColumnSpan(AutomaticCheckBox, 2)
        For Each item In {Tuple.Create("TimeInterval", "Intervalo entre ejecuciones (minutos)"), Tuple.Create("Attemps", "Intentos"), Tuple.Create("TimeAttemp", "Tiempo entre intentos (minutos)"), Tuple.Create("AfterHour", "Responder después de (horas)")}
            Numbers(item.Item1) = New NumericUpDown With {.Maximum = 100000, .Width = 100}
            editors.Controls.Add(New Label With {.Text = item.Item2, .AutoSize = True, .Anchor = AnchorStyles.Left})
            editors.Controls.Add(Numbers(item.Item1))
        Next
        Dim hoursBox As New GroupBox With {.Text = "Horas del día en que se ejecuta (0 a 23)", .Dock = DockStyle.Fill}
        hoursBox.Controls.Add(HoursGrid)
        ClientPanel.Controls.Add(hoursBox)
        ClientPanel.Controls.Add(editors)
    End Sub

    Protected Overrides Sub LoadData()
        Config = LoadConfig()
        With Config.GeneralConfig
            AutomaticCheckBox.Checked = .AutomaticEnabled
            Numbers("TimeInterval").Value = .TimeInterval
            Numbers("Attemps").Value = .Attemps
            Numbers("TimeAttemp").Value = .TimeAttemp
            Numbers("AfterHour").Value = .AfterHour
        End With
        HoursGrid.Rows.Clear()
        For Each daily In Config.DailyHours
            HoursGrid.Rows.Add(daily.Hour.ToString())
        Next
    End Sub

    Protected Overrides Sub SaveData()
        Dim hours = FilledRows(HoursGrid).Select(Function(r) CInt(CellText(r.Cells("Hour")))).ToList()
        If hours.Any(Function(h) h < 0 OrElse h > 23) Then Throw New Exception("Las horas deben estar entre 0 y 23.")
        With Config.GeneralConfig
            .AutomaticEnabled = AutomaticCheckBox.Checked
            .TimeInterval = CInt(Numbers("TimeInterval").Value)
            .Attemps = CInt(Numbers("Attemps").Value)
            .TimeAttemp = CInt(Numbers("TimeAttemp").Value)
            .AfterHour = CInt(Numbers("AfterHour").Value)
        End With
        Config.DailyHours = hours.Distinct().OrderBy(Function(h) h).Select(Function(h) New CancelacionConfigDailyHours With {.Hour = h}).ToList()
        Config.SaveToFile(ConfigFileName)
        LoadData()
    End Sub
End Class
