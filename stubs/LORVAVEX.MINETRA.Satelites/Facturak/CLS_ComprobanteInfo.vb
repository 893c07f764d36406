' Stand-in for Facturak's CFDI entity: the SAT's cancellation statuses of a CFDI.
Namespace LORVAVEX.MINETRA.Satelites.Facturak
    Public Class CLS_ComprobanteInfo
        Public Enum eEstatusCancelacion
            enProceso
            Cancelado
        End Enum
    End Class
End Namespace
