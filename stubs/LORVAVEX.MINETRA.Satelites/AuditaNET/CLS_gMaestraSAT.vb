' Stand-in for AuditaNET's SAT master (book gMaestraSAT, the CFDIs downloaded from the SAT): its
' base data layer, voucher and payment-complement books, and the column names of their tables.
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects

Namespace LORVAVEX.MINETRA.Satelites.AuditaNET.Core.DataLayer
    Public Class CLS_gMaestraSAT_DAL
        Private m_ConnectionString As String

        Public Property BookName As String = "gMaestraSAT"

        ''' <summary>The book database of the settings in force unless one is given.</summary>
        Public Property ConnectionString As String
            Get
                If String.IsNullOrEmpty(m_ConnectionString) AndAlso [GLOBAL].CONFIG IsNot Nothing Then Return [GLOBAL].CONFIG.CONN_STRING_BOOK
                Return m_ConnectionString
            End Get
            Set(value As String)
                m_ConnectionString = value
            End Set
        End Property

        Public Class FieldName
            Public Const Cancelado As String = "CanceladoSAT"
        End Class
    End Class

    Public Class CLS_gComprobanteSAT_DAL
        Public Property BookName As String = "gComprobanteSATENC"
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.Satelites.AuditaNET.Core.DataLayer.Complementos.Pagos
    Public Class CLS_ComplementosPagosSATDAL
        Public Property BookName2 As String = "ComplementosPagosPagoSAT"
        Public Property BookName3 As String = "ComplementosPagosDoctoRelacionadoSAT"
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.Satelites.AuditaNET.Core.EntityObjects
    Public Class CLS_gMaestraSATInfo
        Public Class FieldNames
            Public Const Num_doc As String = "Num_doc"
            Public Const AcuseCanceladoSAT As String = "AcuseCanceladoSAT"
        End Class
    End Class

    Public Class CLS_gComprobanteSATInfo
        Public Class TABLEFieldNames
            Public Const IdgMaestraSAT As String = "IdgMaestraSAT"
            Public Const CfdiRelacionadoUUIDSAT As String = "CfdiRelacionadoUUIDSAT"
        End Class
    End Class

    ''' <summary>Column names of the SAT master: the plain names with the SAT suffix.</summary>
    Public Class CLS_gMaestraSATFieldNames
        Inherits CLS_gMaestraInfo.FieldNames
        Public Overrides ReadOnly Property ID As String = "Num_doc"
        Public Overrides ReadOnly Property IdPDF As String = "IdPDFSAT"
        Public Overrides ReadOnly Property AgrupacionId As String = "AgrupacionIdSAT"
        Public Overrides ReadOnly Property Año As String = "AnioSAT"
        Public Overrides ReadOnly Property Mes As String = "MesSAT"
        Public Overrides ReadOnly Property Cancelado As String = "CanceladoSAT"
        Public Overrides ReadOnly Property FechaTimbrado As String = "FechaTimbradoSAT"
        Public Overrides ReadOnly Property FechaFacturacion As String = "FechaFacturacionSAT"
        Public Overrides ReadOnly Property Origen As String = "OrigenSAT"
        Public Overrides ReadOnly Property uuid As String = "UUIDSAT"
        Public Overrides ReadOnly Property Serie As String = "SerieSAT"
        Public Overrides ReadOnly Property Folio As String = "FolioSAT"
        Public Overrides ReadOnly Property RFCEmisor As String = "RFCEmisorSAT"
        Public Overrides ReadOnly Property RFCReceptor As String = "RFCReceptorSAT"
        Public Overrides ReadOnly Property RazonSocialEmisor As String = "RazonSocialEmisorSAT"
        Public Overrides ReadOnly Property RazonSocialReceptor As String = "RazonSocialReceptorSAT"
        Public Overrides ReadOnly Property Subtotal As String = "SubtotalSAT"
        Public Overrides ReadOnly Property Iva As String = "IvaSAT"
        Public Overrides ReadOnly Property Total As String = "TotalSAT"
        Public Overrides ReadOnly Property TipoComprobante As String = "TipoComprobanteSAT"
        Public Overrides ReadOnly Property Moneda As String = "MonedaSAT"
        Public Overrides ReadOnly Property TipoDeCambio As String = "TipoCambioSAT"
        Public Overrides ReadOnly Property Informacion As String = "InformacionSAT"
        Public Overrides ReadOnly Property IsValid As String = "IsValidSAT"
        Public Overrides ReadOnly Property ClaveNomina As String = "ClaveNominaSAT"
        Public Overrides ReadOnly Property TipoNomina As String = "TipoNominaSAT"
        Public Overrides ReadOnly Property PeriodicidadPago As String = "PeriodicidadPagoSAT"
        Public Overrides ReadOnly Property FechaPago As String = "FechaPagoSAT"
        Public Overrides ReadOnly Property PolizaGenerada As String = "PolizaGeneradaSAT"
        Public Overrides ReadOnly Property FechaGeneracionPoliza As String = "FechaGeneracionPolizaSAT"
        Public Overrides ReadOnly Property CanceladoContabilizado As String = "CanceladoContabilizadoSAT"
        Public Overrides ReadOnly Property AcuseCancelado As String = "AcuseCanceladoSAT"
        Public Overrides ReadOnly Property Descuento As String = "DescuentoSAT"
        Public Overrides ReadOnly Property ISHPorcentaje As String = "ISHPorcentajeSAT"
        Public Overrides ReadOnly Property ISHImporte As String = "ISHImporteSAT"
        Public Overrides ReadOnly Property VersionCFDI As String = "VersionSAT"
        Public Overrides ReadOnly Property FormaDePago As String = "FormaDePagoSAT"
        Public Overrides ReadOnly Property MetodoDePago As String = "MetodoDePagoSAT"
        Public Overrides ReadOnly Property FechaCancelacion As String = "FechaCancelacionSAT"
        Public Overrides ReadOnly Property FechaCambioEstatus As String = "FechaCambioEstatusSAT"
        Public Overrides ReadOnly Property MontoPago As String = "MontoPagoSAT"
        Public Overrides ReadOnly Property LugarExpedicion As String = "LugarExpedicionSAT"
        Public Overrides ReadOnly Property Observaciones1 As String = "ObservacionesSAT1"
        Public Overrides ReadOnly Property Observaciones2 As String = "ObservacionesSAT2"
        Public Overrides ReadOnly Property Observaciones3 As String = "ObservacionesSAT3"
        Public Overrides ReadOnly Property Observaciones4 As String = "ObservacionesSAT4"
        Public Overrides ReadOnly Property Observaciones5 As String = "ObservacionesSAT5"
    End Class
End Namespace

