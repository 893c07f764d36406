' Stand-in for the SAT (the tax authority's CFDI status service and its cancellation records) that
' both CFDLib's PAC client and Facturak's status query reach. Each CFDI's status is a row of
' SATCfdiStatus in the book database (CONFIG.SystemConnectionString): Estado (Vigente, Cancelado),
' EsCancelable (Cancelable sin aceptación, Cancelable con aceptación, No cancelable) and
' EstatusCancelacion (blank, En proceso, Cancelado sin aceptación, Cancelado con aceptación,
' Solicitud rechazada). A UUID it doesn't hold is "No Encontrado".
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess

Namespace CFDLib.SAT
    Public Class SatCfdiStatus
        Private Shared Function ConnectionString() As String
            Return [GLOBAL].CONFIG.SystemConnectionString
        End Function

        Public Property Estado As String
        Public Property EsCancelable As String
        Public Property EstatusCancelacion As String
        Public Property CodigoEstatus As String

        ''' <summary>The status of the CFDI whose issuer, receiver, total and UUID all match.</summary>
        Public Shared Function Consultar(rfcEmisor As String, rfcReceptor As String, total As Double, uuid As String) As SatCfdiStatus
            Dim t = SqlHelper.ExecuteDatatable("SELECT Estado, EsCancelable, EstatusCancelacion, Total FROM SATCfdiStatus WHERE UUID = @uuid AND RFCEmisor = @rfcE AND RFCReceptor = @rfcR",
                ConnectionString, New Dictionary(Of String, Object) From {{"@uuid", uuid}, {"@rfcE", rfcEmisor}, {"@rfcR", rfcReceptor}})
            Dim row = t.Rows.Cast(Of DataRow).FirstOrDefault(Function(r) Math.Abs(Convert.ToDouble(r("Total")) - total) < 0.005)
            If row Is Nothing Then Return New SatCfdiStatus With {.Estado = "No Encontrado", .EsCancelable = "", .EstatusCancelacion = "", .CodigoEstatus = "N - 602: Comprobante no encontrado."}
            Return New SatCfdiStatus With {.Estado = row("Estado").ToString(), .EsCancelable = row("EsCancelable").ToString(), .EstatusCancelacion = row("EstatusCancelacion").ToString(), .CodigoEstatus = "S - Comprobante obtenido satisfactoriamente."}
        End Function

        ''' <summary>
        ''' A cancellation request sent by the issuer through a PAC: a CFDI cancellable without
        ''' acceptance is cancelled, one that needs acceptance waits for the receiver (En proceso).
        ''' </summary>
        Public Shared Function Cancelar(rfcEmisor As String, rfcReceptor As String, total As Double, uuid As String, motivo As String, folioSustitucion As String) As SatCfdiStatus
            Dim status = Consultar(rfcEmisor, rfcReceptor, total, uuid)
            If status.Estado = "No Encontrado" Then Return status
            If motivo = "01" AndAlso String.IsNullOrWhiteSpace(folioSustitucion) Then status.CodigoEstatus = "301 - El motivo 01 requiere el folio fiscal que sustituye." : Return status
            If status.Estado <> "Vigente" OrElse status.EsCancelable = "No cancelable" OrElse status.EstatusCancelacion = "En proceso" Then
                status.CodigoEstatus = "205 - El comprobante no puede cancelarse en su estado actual." : Return status
            End If
            If status.EsCancelable = "Cancelable sin aceptación" Then
                Change(uuid, "Cancelado", "Cancelado sin aceptación")
            Else
                Change(uuid, "Vigente", "En proceso")
            End If
            status = Consultar(rfcEmisor, rfcReceptor, total, uuid)
            status.CodigoEstatus = "201 - Solicitud de cancelación recibida."
            Return status
        End Function

        ''' <summary>The receiver's answer to a request En proceso: accepted cancels it, rejected leaves it Vigente.</summary>
        Public Shared Function Responder(uuid As String, aceptar As Boolean) As Boolean
            Dim t = SqlHelper.ExecuteDatatable("SELECT EstatusCancelacion FROM SATCfdiStatus WHERE UUID = @uuid", ConnectionString, New Dictionary(Of String, Object) From {{"@uuid", uuid}})
            If t.Rows.Count = 0 OrElse t.Rows(0)(0).ToString() <> "En proceso" Then Return False
            If aceptar Then Change(uuid, "Cancelado", "Cancelado con aceptación") Else Change(uuid, "Vigente", "Solicitud rechazada")
            Return True
        End Function

        Private Shared Sub Change(uuid As String, estado As String, estatusCancelacion As String)
            SqlHelper.ExecuteNonQuery("UPDATE SATCfdiStatus SET Estado = @estado, EstatusCancelacion = @estatus WHERE UUID = @uuid", ConnectionString,
                New Dictionary(Of String, Object) From {{"@estado", estado}, {"@estatus", estatusCancelacion}, {"@uuid", uuid}})
        End Sub
    End Class
End Namespace
