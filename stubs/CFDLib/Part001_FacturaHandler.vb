' Stand-in for CFDLib's PAC clients as part 001 calls them: Edicom and ComercioDigital send the
' cancellation to the SAT stand-in like InvoiceOne does, and every answer names its PAC and date.
Imports System.Xml.Linq
Imports CFDLib.SAT

Namespace CFDLib.Bussines
    Partial Public Class FacturaHandler
        Partial Public Class CfdiStatusInfo
            Public Property PAC As String
            Public Property Fecha As Date
            Public Property RfcEmisor As String
            Public Property RfcReceptor As String
            Public Property UUID As String
        End Class

        Private Shared Function Answer(pac As String, rfcEmisor As String, rfcReceptor As String, uuid As String, status As SatCfdiStatus) As CfdiStatusInfo
            Return New CfdiStatusInfo With {.PAC = pac, .Fecha = Now, .Estatus = status.Estado, .EsCancelable = status.EsCancelable, .EstatusCancelacion = status.EstatusCancelacion,
                .CodigoEstatus = status.CodigoEstatus, .RfcEmisor = rfcEmisor, .RfcReceptor = rfcReceptor, .UUID = uuid,
                .AcuseXml = New XElement("Acuse", New XAttribute("Fecha", Now.ToString("s")), New XAttribute("RfcEmisor", rfcEmisor), New XAttribute("PAC", pac),
                    New XElement("Folios", New XElement("UUID", uuid), New XElement("EstatusUUID", status.CodigoEstatus.Split(" "c)(0)))).ToString()}
        End Function

        Public Function EdicomCancelaCFDI(production As Boolean, user As String, password As String, rfcEmisor As String, rfcReceptor As String, uuid As String, total As Double,
                                          pfxFile As String, pfxPassword As String, motive As String, substitutionFolio As String) As CfdiStatusInfo
            If String.IsNullOrWhiteSpace(user) OrElse String.IsNullOrWhiteSpace(password) Then Throw New Exception("EdicomCancelaCFDI: usuario o contraseña no especificados.")
            If String.IsNullOrWhiteSpace(pfxFile) Then Throw New Exception("EdicomCancelaCFDI: no se recibió el certificado (PFX) del emisor.")
            Return Answer("EDICOM", rfcEmisor, rfcReceptor, uuid, SatCfdiStatus.Cancelar(rfcEmisor, rfcReceptor, total, uuid, motive, substitutionFolio))
        End Function

        ''' <summary>ComercioDigital's CFDI 3.3 cancellation (no motive: the SAT takes it as motive 02).</summary>
        Public Function ComercioDigitalCancelaCFDI33(production As Boolean, user As String, password As String, endPoint As String, rfcEmisor As String, uuid As String, certificatePassword As String,
                                                     keyBase64 As String, cerBase64 As String, emailEmisor As String, email As String, rfcReceptor As String, total As Double, serie As String) As CfdiStatusInfo
            If String.IsNullOrWhiteSpace(user) OrElse String.IsNullOrWhiteSpace(password) Then Throw New Exception("ComercioDigitalCancelaCFDI33: usuario o contraseña no especificados.")
            If String.IsNullOrWhiteSpace(keyBase64) OrElse String.IsNullOrWhiteSpace(cerBase64) Then Throw New Exception("ComercioDigitalCancelaCFDI33: no se recibieron la llave y el certificado del emisor.")
            Return Answer("COMERCIODIGITAL", rfcEmisor, rfcReceptor, uuid, SatCfdiStatus.Cancelar(rfcEmisor, rfcReceptor, total, uuid, "02", ""))
        End Function
    End Class
End Namespace
