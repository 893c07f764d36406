' Stand-in for Facturak as part 002 calls it beyond the other parts: a cancellation read by its
' document number, the suppliers' requests in process whose issuer is not yet known, and the CFDI
' type (TypeCFD) that CLS_ComprobanteBAL.GetCFDTypeByOperType names.
Namespace LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer
    Partial Public Class CLS_FacturasCancelacion_BAL
        ''' <summary>The cancellation with that document number (NUM_DOC), or Nothing.</summary>
        Public Function GetEntityObject(Id As Integer) As EntityObjects.CLS_FacturasCancelacion_Info
            Return Find("NUM_DOC = @id", New Dictionary(Of String, Object) From {{"@id", Id}}).FirstOrDefault()
        End Function

        ''' <summary>Received requests (suppliers) in process of cancellation whose issuer RFC is empty.</summary>
        Public Function GetCancelacionesPorResponderSinRFCEmisorConEstatusEnProceso() As List(Of EntityObjects.CLS_FacturasCancelacion_Info)
            Return FindInfos("Tipo = @tipo AND (RFCEmisor IS NULL OR RFCEmisor = '') AND EstatusCancelacion = @estatus",
                             New Dictionary(Of String, Object) From {{"@tipo", CInt(EntityObjects.CLS_FacturasCancelacion_Info.eTipoCancelacion.Proveedores)}, {"@estatus", CInt(CLS_ComprobanteInfo.eEstatusCancelacion.EnPendiente)}})
        End Function
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.Satelites.Facturak
    ''' <summary>A CFDI's type by its name (Ingreso, Egreso, Pago, Nomina, Traslado).</summary>
    Public Class TypeCFD
        Private ReadOnly m_Name As String
        Private Sub New(name As String)
            m_Name = name
        End Sub
        Public Shared Widening Operator CType(name As String) As TypeCFD
            Return New TypeCFD(name)
        End Operator
        Public Overrides Function ToString() As String
            Return m_Name
        End Function
    End Class
End Namespace
