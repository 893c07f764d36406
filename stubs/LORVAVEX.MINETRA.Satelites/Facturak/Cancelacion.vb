' Stand-in for Facturak's cancellation services: the SAT status query (through the SAT stand-in of
' CFDLib), the texts the SAT answers mapped to the status enums, the cancellation series and mail
' templates, and the SAT catalogue of cancellation motives.
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Facturak.EntityObjects

Namespace LORVAVEX.MINETRA.Satelites.Facturak.EntityObjects
    Public Class CLS_CfdiStatusInfo
        Public Property Estado As String
        Public Property EsCancelable As String
        Public Property EstatusCancelacion As String
        Public Property CodigoEstatus As String
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer
    Public Class CLS_ComprobanteBAL
        Public Shared Function GetCfdiStatus(rfcEmisor As String, rfcReceptor As String, total As Double, uuid As String) As CLS_CfdiStatusInfo
            Dim s = CFDLib.SAT.SatCfdiStatus.Consultar(rfcEmisor, rfcReceptor, total, uuid)
            Return New CLS_CfdiStatusInfo With {.Estado = s.Estado, .EsCancelable = s.EsCancelable, .EstatusCancelacion = s.EstatusCancelacion, .CodigoEstatus = s.CodigoEstatus,
                .RfcEmisor = rfcEmisor, .RfcReceptor = rfcReceptor, .Total = total, .UUID = uuid}
        End Function
    End Class

    Public Class CLS_CancelacionCFDI
        Public Shared Function GetEnumEsCancelable(text As String) As CLS_ComprobanteInfo.eEsCancelable
            Dim t = PROCNASA.RemoveSpecialCharacters(If(text, "")).ToUpperInvariant()
            If t.Contains("SIN ACEPTACION") Then Return CLS_ComprobanteInfo.eEsCancelable.Solo_Cancelable_Por_Deservasión
            If t.Contains("CON ACEPTACION") Then Return CLS_ComprobanteInfo.eEsCancelable.Cancelable_Con_Acepatacion_Del_Receptor
            Return CLS_ComprobanteInfo.eEsCancelable.NoCancelable
        End Function

        Public Shared Function GetEnumEstatusCancelacion(text As String) As CLS_ComprobanteInfo.eEstatusCancelacion
            Dim t = PROCNASA.RemoveSpecialCharacters(If(text, "")).ToUpperInvariant()
            If t.Contains("PROCESO") Then Return CLS_ComprobanteInfo.eEstatusCancelacion.enProceso
            If t.Contains("SIN ACEPTACION") OrElse t.Contains("PLAZO VENCIDO") Then Return CLS_ComprobanteInfo.eEstatusCancelacion.Cancelado_Sin_Aceptacion_De_Prov
            If t.Contains("CON ACEPTACION") Then Return CLS_ComprobanteInfo.eEstatusCancelacion.Cancelado_Con_Aceptacion_De_Prov
            If t.Contains("RECHAZ") Then Return CLS_ComprobanteInfo.eEstatusCancelacion.NoRespuestaDeSolicitud
            If t.Contains("CANCELAD") Then Return CLS_ComprobanteInfo.eEstatusCancelacion.Cancelado
            Return CLS_ComprobanteInfo.eEstatusCancelacion.Vigente
        End Function

        ''' <summary>Adds the series of cancellations received (CA) and external (CAE) when missing.</summary>
        Public Shared Sub VerifySeriesCancelacionRecibidas()
            For Each serie In {"CA", "CAE"}
                If Rows("Series", "Serie = @s", New Dictionary(Of String, Object) From {{"@s", serie}}).Rows.Count = 0 Then
                    Insert("Series", New Dictionary(Of String, Object) From {{"Serie", serie}, {"Folio", 1}, {"Descripcion", "Cancelaciones"}})
                End If
            Next
        End Sub

        ''' <summary>Adds the mail template of cancellation answers when missing.</summary>
        Public Shared Sub VerifyMailTemplate()
            Dim values = New Dictionary(Of String, Object) From {{"@name", "RespuestaCancelacion"}, {"@subject", "Respuesta a la solicitud de cancelación del CFDI {UUID}"},
                {"@body", "La solicitud de cancelación del CFDI {UUID} fue {RESPUESTA}."}}
            If Convert.ToInt32(SqlHelper.ExecuteScalar("SELECT COUNT(*) FROM dbMAILTEMPLATES WHERE Name = @name", Connection(), values)) = 0 Then
                SqlHelper.ExecuteNonQuery("INSERT INTO dbMAILTEMPLATES (Name, Subject, Body) VALUES (@name, @subject, @body)", Connection(), values)
            End If
        End Sub
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.Satelites.Facturak.Business
    ''' <summary>The SAT's catalogue of cancellation motives (c_MotivoCancelacion).</summary>
    Public Class CLS_CFDIMotivoCancelacionBAL
        Public Function GetBookStructure(assemblyName As String) As CLS_BookStructure
            Return BookStructures.Make(assemblyName, "MotivoCancelacion", "Motivos de cancelación", {"Clave", "CLAVE"}, {"Descripcion", "TEXTO"})
        End Function

        Public Function GetData() As DataTable
            Dim t As New DataTable("MotivoCancelacion")
            t.Columns.Add("Clave")
            t.Columns.Add("Descripcion")
            t.Rows.Add("01", "Comprobante emitido con errores con relación")
            t.Rows.Add("02", "Comprobante emitido con errores sin relación")
            t.Rows.Add("03", "No se llevó a cabo la operación")
            t.Rows.Add("04", "Operación nominativa relacionada en una factura global")
            Return t
        End Function

        Public Function GetSimpleHelpTable() As DataTable
            Return GetData()
        End Function
    End Class
End Namespace
