' Stand-in for CFDLib's PAC client: a cancellation goes to the SAT stand-in (SatCfdiStatus) and its
' answer comes back with a receipt (acuse) in XML.
Imports System.Xml.Linq
Imports CFDLib.SAT

Namespace CFDLib.Bussines
    Public Class FacturaHandler
        Public Class CfdiStatusInfo
            Public Enum eEstatusCancelacion
                Pendiente_Por_Respuesta_Del_Cliente = 6
                Serie_Cancelada = 4
            End Enum
            Public Property Estatus As String
            Public Property EsCancelable As String
            Public Property EstatusCancelacion As String
            Public Property AcuseXml As String
            Public Property CodigoEstatus As String
        End Class

        ''' <summary>Asks the SAT to cancel a CFDI with the issuer's certificate (PFX) and the PAC's credentials.</summary>
        Public Function InvoiceOneCancelaCFDI(production As Boolean, user As String, password As String, rfcEmisor As String, rfcReceptor As String, total As Double, uuid As String,
                                              pfxFile As String, pfxPassword As String, motive As String, substitutionFolio As String) As CfdiStatusInfo
            If String.IsNullOrWhiteSpace(user) OrElse String.IsNullOrWhiteSpace(password) Then Throw New Exception("PAC: usuario o contraseña no especificados.")
            If String.IsNullOrWhiteSpace(pfxFile) Then Throw New Exception("PAC: no se recibió el certificado (PFX) del emisor.")
            Dim status = SatCfdiStatus.Cancelar(rfcEmisor, rfcReceptor, total, uuid, motive, substitutionFolio)
            Dim acuse As New XElement("Acuse", New XAttribute("Fecha", Now.ToString("s")), New XAttribute("RfcEmisor", rfcEmisor),
                New XElement("Folios", New XElement("UUID", uuid), New XElement("EstatusUUID", status.CodigoEstatus.Split(" "c)(0)), New XElement("Motivo", motive)))
            Return New CfdiStatusInfo With {.Estatus = status.Estado, .EsCancelable = status.EsCancelable, .EstatusCancelacion = status.EstatusCancelacion, .CodigoEstatus = status.CodigoEstatus, .AcuseXml = acuse.ToString()}
        End Function
    End Class
End Namespace
