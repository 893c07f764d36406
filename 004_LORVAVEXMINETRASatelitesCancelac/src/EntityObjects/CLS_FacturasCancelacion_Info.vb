' Carries one invoice cancellation record between layers: its parties, CFDI identifiers, amount,
' dates, status, reasons and acknowledgements, plus a list of detail rows. FieldNames holds the
' column name for each property, and its nested Details class does the same for DetailsInfo. Id
' maps to NUM_DOC, and every other property maps to a column of the same name.
Imports LORVAVEX.MINETRA.Satelites.Facturak

Namespace EntityObjects
    Public Class CLS_FacturasCancelacion_Info
        Public Property Id As Integer

        ''' <summary>
        ''' When nothing assigns it, it keeps the default 0, which reads as both Aceptada and
        ''' RespuestaPendienteDeCliente.
        ''' </summary>
        Public Property Tipo As eTipoCancelacion

        ''' <summary>
        ''' Keep these numbers: Cancelacion is -1, so only the two pending states are zero or above.
        ''' Cancelada (cancelled outright) is Cancelacion; Aceptada (a cancellation that awaits the
        ''' client's acceptance) is RespuestaPendienteDeCliente.
        ''' </summary>
        Public Enum eTipoCancelacion
            ''' <summary>
            ''' Cancelacion and Cancelada share -1, so a stored value cannot tell them apart, and
            ''' Equals or Select Case treats them as one state.
            ''' </summary>
            Cancelacion = -1
            Cancelada = -1
            ''' <summary>
            ''' Aceptada and RespuestaPendienteDeCliente share 0 in the same way. Only
            ''' RespuestaPendienteAProveedor has a value of its own.
            ''' </summary>
            Aceptada = 0
            RespuestaPendienteDeCliente = 0
            RespuestaPendienteAProveedor = 1

        End Enum

        Public Property RFCEmisor As String
        Public Property RFCReceptor As String
        Public Property EmailEmisor As String
        Public Property EmailReceptor As String
        Public Property UUID As String
        Public Property FolioSerie As String
        Public Property FolioNumber As String
        Public Property TipoComprobante As String
        ''' <summary>
        ''' The three DateTime properties are not nullable and hold DateTime.MinValue until set, so
        ''' an unset date can only be recognised by that value.
        ''' </summary>
        Public Property FechaEmision As DateTime
        Public Property Total As Double
        ''' <summary>
        ''' Its type is the enum nested in CLS_ComprobanteInfo, so its values are defined there and
        ''' not in eTipoCancelacion.
        ''' </summary>
        Public Property EstatusCancelacion As CLS_ComprobanteInfo.eEstatusCancelacion
        Public Property FechaCancelacion As DateTime
        Public Property FechaSolicitud As DateTime
        Public Property ComprobanteBookId As Integer
        Public Property ComprobanteId As Integer
        Public Property OperacionBookId As Integer
        Public Property OperacionId As Integer
        Public Property EmisorRazonSocial As String
        Public Property ReceptorRazonSocial As String
        Public Property MotivoCancelacion As String
        ''' <summary>
        ''' This class never creates the list, so it stays Nothing until a caller assigns one.
        ''' </summary>
        Public Property Details As List(Of DetailsInfo)
        Public Property UsuarioEstatus As String
        Public Property Estatus As String
        Public Property FolioCancelacionERP As String
        Public Property MotivoCancelacionERP As String
        Public Property MotivoCancelacionSAT As String
        Public Property UUIDSustitucionSAT As String
        Public Property AcuseCancelacionSolicitud As String
        Public Property AcuseCancelacionFinal As String
        Public Property MotivoSAT As String
        Public Property FolioSustitucion As String

        ''' <summary>
        ''' The column names are kept as constants so queries and row mapping share one spelling.
        ''' Changing a value changes which column every user of that constant reads.
        ''' </summary>
        Public Class FieldNames
            Public Const Id As String = "NUM_DOC"
            Public Const Tipo As String = "Tipo"
            Public Const RFCEmisor As String = "RFCEmisor"
            Public Const RFCReceptor As String = "RFCReceptor"
            Public Const EmailEmisor As String = "EmailEmisor"
            Public Const EmailReceptor As String = "EmailReceptor"
            Public Const UUID As String = "UUID"
            Public Const FolioSerie As String = "FolioSerie"
            Public Const FolioNumber As String = "FolioNumber"
            Public Const TipoComprobante As String = "TipoComprobante"
            Public Const FechaEmision As String = "FechaEmision"
            Public Const Total As String = "Total"
            Public Const EstatusCancelacion As String = "EstatusCancelacion"
            Public Const FechaCancelacion As String = "FechaCancelacion"
            Public Const FechaSolicitud As String = "FechaSolicitud"
            Public Const ComprobanteBookId As String = "ComprobanteBookId"
            Public Const ComprobanteId As String = "ComprobanteId"
            Public Const OperacionBookId As String = "OperacionBookId"
            Public Const OperacionId As String = "OperacionId"
            Public Const EmisorRazonSocial As String = "EmisorRazonSocial"
            Public Const ReceptorRazonSocial As String = "ReceptorRazonSocial"
            Public Const MotivoCancelacion As String = "MotivoCancelacion"
            Public Const Estatus As String = "Estatus"
            Public Const UsuarioEstatus As String = "UsuarioEstatus"
            Public Const FolioCancelacionERP As String = "FolioCancelacionERP"
            Public Const MotivoCancelacionERP As String = "MotivoCancelacionERP"
            Public Const MotivoCancelacionSAT As String = "MotivoCancelacionSAT"
            Public Const UUIDSustitucionSAT As String = "UUIDSustitucionSAT"
            Public Const AcuseCancelacionSolicitud As String = "AcuseCancelacionSolicitud"
            Public Const AcuseCancelacionFinal As String = "AcuseCancelacionFinal"
            Public Const MotivoSAT As String = "MotivoSAT"
            Public Const FolioSustitucion As String = "FolioSustitucion"

            ''' <summary>
            ''' The detail columns end in an underscore to match the DetailsInfo properties, and
            ''' their Id maps to idDet.
            ''' </summary>
            Public Class Details
                Public Const Id As String = "idDet"
                Public Const FechaConsulta_ As String = "FechaConsulta_"
                Public Const Usuario_ As String = "Usuario_"
                Public Const FolioNumber_ As String = "FolioNumber_"
                Public Const FolioSerie_ As String = "FolioSerie_"
                Public Const UUID_ As String = "UUID_"
                Public Const PSECFDI_ As String = "PSECFDI_"
            End Class
        End Class

        ''' <summary>
        ''' Holds one detail row of a cancellation inside Details. Each property matches a
        ''' FieldNames.Details column.
        ''' </summary>
        Public Class DetailsInfo
            Public Property Id As Integer
            Public Property FechaConsulta_ As DateTime
            Public Property Usuario_ As String
            Public Property FolioNumber_ As String
            Public Property FolioSerie_ As String
            Public Property UUID_ As String
            Public Property PSECFDI_ As Integer
        End Class
    End Class
End Namespace
