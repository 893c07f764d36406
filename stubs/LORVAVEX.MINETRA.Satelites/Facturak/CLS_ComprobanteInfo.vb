' Stand-in for Facturak's CFDI entity: the SAT's cancellation statuses of a CFDI. The numbers are the
' ones the callers store and filter on (EstatusCancelacion = 6 is a request in process); names the
' callers use for the same case share its value.
Namespace LORVAVEX.MINETRA.Satelites.Facturak
    Public Class CLS_ComprobanteInfo
        Public Enum eEstatusCancelacion
            Vigente = 0
            Cancelado = 1
            Cancelado_Sin_Aceptacion_De_Prov = 2
            Cancelado_Con_Aceptacion_De_Prov = 3
            Serie_Cancelada = 4
            NoRespuestaDeSolicitud = 5
            SinRespuesta = 5
            enProceso = 6
            En_Proceso_de_Cancelación = 6
            EnPendiente = 6
            Pendiente_Por_Respuesta_Del_Cliente = 6
            Pendiente_Proveedor = 6
            Respuesta_pendiente_de_firma = 7
            Cancelada = 8
        End Enum

        Public Enum eEsCancelable
            NoCancelable = 0
            Cancelable_Con_Acepatacion_Del_Receptor = 1
            CancelableEnPlazoConAceptacion = 1
            Solo_Cancelable_Por_Deservasión = 2
            PendienteDeAutorizarMasivamente = 3
        End Enum
    End Class
End Namespace
