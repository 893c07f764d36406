' Stand-in for Guardata's CFDI master entities: one issued or received CFDI of book gMaestra and the
' column names of its header table.
Namespace LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
    Public Class CLS_gMaestraInfo
        Public Property ID As Integer
        Public Property IdPDF As Integer
        Public Property AgrupacionId As Integer
        Public Property Año As Integer
        Public Property Mes As String
        Public Property Cancelado As Boolean
        Public Property FechaTimbrado As DateTime
        Public Property FechaFacturacion As DateTime
        Public Property Origen As String
        Public Property uuid As String
        Public Property Serie As String
        Public Property Folio As String
        Public Property RFCEmisor As String
        Public Property RFCReceptor As String
        Public Property RazonSocialEmisor As String
        Public Property RazonSocialReceptor As String
        Public Property Subtotal As Double
        Public Property Iva As Double
        Public Property Total As Double
        Public Property TipoComprobante As String
        Public Property Moneda As String
        Public Property TipoDeCambio As Double
        Public Property Informacion As String
        Public Property IsValid As Boolean
        Public Property ClaveNomina As String
        Public Property TipoNomina As String
        Public Property PeriodicidadPago As String
        Public Property FechaPago As DateTime
        Public Property PolizaGenerada As Boolean
        Public Property FechaGeneracionPoliza As DateTime
        Public Property CanceladoContabilizado As Boolean
        Public Property AcuseCancelado As String
        Public Property Descuento As Double
        Public Property ISHPorcentaje As Double
        Public Property ISHImporte As Double
        Public Property VersionCFDI As String
        Public Property Version As String
        Public Property FormaDePago As String
        Public Property MetodoDePago As String
        Public Property EstatusSAT As String
        Public Property FechaIniSAT As String
        Public Property FechaUltSAT As String
        Public Property MontoPago As Decimal
        Public Property FechaCancelacion As DateTime
        Public Property FechaCambioEstatus As DateTime
        Public Property LugarExpedicion As String
        Public Property Observaciones1 As String
        Public Property Observaciones2 As String
        Public Property Observaciones3 As String
        Public Property Observaciones4 As String
        Public Property Observaciones5 As String

        ''' <summary>Column names of gMaestra; the SAT master overrides them with its own.</summary>
        Public Class FieldNames
            Public Overridable ReadOnly Property ID As String = "NUM_DOC"
            Public Overridable ReadOnly Property IdPDF As String = "IdPDF"
            Public Overridable ReadOnly Property AgrupacionId As String = "AgrupacionId"
            Public Overridable ReadOnly Property Año As String = "Anio"
            Public Overridable ReadOnly Property Mes As String = "Mes"
            Public Overridable ReadOnly Property Cancelado As String = "Cancelado"
            Public Overridable ReadOnly Property FechaTimbrado As String = "FechaTimbrado"
            Public Overridable ReadOnly Property FechaFacturacion As String = "FechaFacturacion"
            Public Overridable ReadOnly Property Origen As String = "Origen"
            Public Overridable ReadOnly Property uuid As String = "UUID"
            Public Overridable ReadOnly Property Serie As String = "Serie"
            Public Overridable ReadOnly Property Folio As String = "Folio"
            Public Overridable ReadOnly Property RFCEmisor As String = "RFCEmisor"
            Public Overridable ReadOnly Property RFCReceptor As String = "RFCReceptor"
            Public Overridable ReadOnly Property RazonSocialEmisor As String = "RazonSocialEmisor"
            Public Overridable ReadOnly Property RazonSocialReceptor As String = "RazonSocialReceptor"
            Public Overridable ReadOnly Property Subtotal As String = "Subtotal"
            Public Overridable ReadOnly Property Iva As String = "Iva"
            Public Overridable ReadOnly Property Total As String = "Total"
            Public Overridable ReadOnly Property TipoComprobante As String = "TipoComprobante"
            Public Overridable ReadOnly Property Moneda As String = "Moneda"
            Public Overridable ReadOnly Property TipoDeCambio As String = "TipoCambio"
            Public Overridable ReadOnly Property Informacion As String = "Informacion"
            Public Overridable ReadOnly Property IsValid As String = "IsValid"
            Public Overridable ReadOnly Property ClaveNomina As String = "ClaveNomina"
            Public Overridable ReadOnly Property TipoNomina As String = "TipoNomina"
            Public Overridable ReadOnly Property PeriodicidadPago As String = "PeriodicidadPago"
            Public Overridable ReadOnly Property FechaPago As String = "FechaPago"
            Public Overridable ReadOnly Property PolizaGenerada As String = "PolizaGenerada"
            Public Overridable ReadOnly Property FechaGeneracionPoliza As String = "FechaGeneracionPoliza"
            Public Overridable ReadOnly Property CanceladoContabilizado As String = "CanceladoContabilizado"
            Public Overridable ReadOnly Property AcuseCancelado As String = "AcuseCancelado"
            Public Overridable ReadOnly Property Descuento As String = "Descuento"
            Public Overridable ReadOnly Property ISHPorcentaje As String = "ISHPorcentaje"
            Public Overridable ReadOnly Property ISHImporte As String = "ISHImporte"
            Public Overridable ReadOnly Property VersionCFDI As String = "VersionCFDI"
            Public Overridable ReadOnly Property FormaDePago As String = "FormaDePago"
            Public Overridable ReadOnly Property MetodoDePago As String = "MetodoDePago"
            Public Overridable ReadOnly Property EstatusSAT As String = "EstatusSAT"
            Public Overridable ReadOnly Property FechaIniSAT As String = "FechaIniSAT"
            Public Overridable ReadOnly Property MontoPago As String = "MontoPago"
            Public Overridable ReadOnly Property FechaCancelacion As String = "FechaCancelacion"
            Public Overridable ReadOnly Property FechaCambioEstatus As String = "FechaCambioEstatus"
            Public Overridable ReadOnly Property LugarExpedicion As String = "LugarExpedicion"
            Public Overridable ReadOnly Property Observaciones1 As String = "Observaciones1"
            Public Overridable ReadOnly Property Observaciones2 As String = "Observaciones2"
            Public Overridable ReadOnly Property Observaciones3 As String = "Observaciones3"
            Public Overridable ReadOnly Property Observaciones4 As String = "Observaciones4"
            Public Overridable ReadOnly Property Observaciones5 As String = "Observaciones5"
        End Class
    End Class

    ''' <summary>A CFDI's voucher row (book gComprobanteEnc) and its column names.</summary>
    Public Class CLS_gComprobanteInfo
        Public Class FieldNames
            Public Overridable ReadOnly Property UUID As String = "UUID"
            Public Overridable ReadOnly Property CfdiRelacionadoUUID As String = "CfdiRelacionadoUUID"
            Public Overridable ReadOnly Property CfdiRelacionadoTipoRelacion As String = "CfdiRelacionadoTipoRelacion"
            Public Overridable ReadOnly Property FechaTimbrado As String = "FechaTimbrado"
        End Class
    End Class
End Namespace
