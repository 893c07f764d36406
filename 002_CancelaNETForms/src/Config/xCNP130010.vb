Imports LORVAVEX.MINETRA.Satelites.Facturak
Imports LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Facturak.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Facturak.eFacturasWinForms
Imports LORVAVEX.MINETRA.Satelites.CancelaNET.EntityObjects

''' <summary>
''' Forced responses (option RESF): the suppliers' cancellation requests still in process that the
''' reject rules of the general configuration have made due (unanswered for RejectAfterHours hours,
''' or for a CFDI issued more than RejectPrevious TypeRejectPrevious ago), rejected on request.
''' </summary>
Public Class xCNP130010
    Inherits ConfigRibbonForm

    Private ReadOnly DueGrid As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .BackgroundColor = SystemColors.Window, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells}
    Private Due As New List(Of Tuple(Of CLS_FacturasCancelacion_Info, String))

    Public Sub New()
        MyBase.New("xCNP130010", "Respuestas forzadas", "Rechazar")
        ClientPanel.Controls.Add(DueGrid)
    End Sub

    ''' <summary>The rule that makes the request due, or Nothing.</summary>
    Public Shared Function DueRule(request As CLS_FacturasCancelacion_Info, rules As CancelacionConfigGeneralConfig) As String
        If rules.RejectAfterHours > 0 AndAlso request.FechaSolicitud <= Now.AddHours(-rules.RejectAfterHours) Then
            Return String.Format("Sin respuesta después de {0} horas", rules.RejectAfterHours)
        End If
        If rules.RejectPrevious > 0 Then
            Dim unit = If(rules.TypeRejectPrevious, "").ToUpper()
            Dim limit = If(unit.StartsWith("D"), Now.AddDays(-rules.RejectPrevious), If(unit.StartsWith("A"), Now.AddYears(-rules.RejectPrevious), Now.AddMonths(-rules.RejectPrevious)))
            If request.FechaEmision < limit Then Return String.Format("Emitido hace más de {0} {1}", rules.RejectPrevious, rules.TypeRejectPrevious)
        End If
        Return Nothing
    End Function

    Protected Overrides Sub LoadData()
        Dim rules = LoadConfig().GeneralConfig
        Dim pending = New CLS_FacturasCancelacion_BAL().GetEntityObjects(CLS_FacturasCancelacion_Info.eTipoCancelacion.Proveedores, CLS_ComprobanteInfo.eEstatusCancelacion.EnPendiente, 0)
        Due = pending.Select(Function(r) Tuple.Create(r, DueRule(r, rules))).Where(Function(t) t.Item2 IsNot Nothing).ToList()
        DueGrid.DataSource = Due.Select(Function(t) New With {t.Item1.UUID, t.Item1.RFCEmisor, t.Item1.EmisorRazonSocial, t.Item1.FolioSerie, t.Item1.FolioNumber, t.Item1.Total,
                                                               t.Item1.FechaEmision, t.Item1.FechaSolicitud, .Regla = t.Item2}).ToList()
        SetProgramMessage(String.Format("Solicitudes por rechazar: {0}", Due.Count))
    End Sub

    Protected Overrides Sub SaveData()
        If Due.Count = 0 Then Throw New Exception("No hay solicitudes por rechazar.")
        If MessageBox.Show(String.Format("¿RECHAZAR las {0} solicitudes de cancelación listadas?", Due.Count), "RECHAZO CANCELACIÓN", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
            Throw New OperationCanceledException("Proceso cancelado por el usuario.")
        End If
        Dim cancelacion As New CLS_CancelacionCFDI With {.InvoiceFunctions = New CLS_Invoices, .Interface2Guardata = New CLS_Interface2Guardata}
        For Each t In Due
            cancelacion.RechazarCancelacion(t.Item1.UUID, t.Item2)
        Next
        LoadData()
    End Sub
End Class
