Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects

Namespace BusinessLayer
    ''' <summary>
    ''' Business layer of the invoice cancellation screen over the SAT master's data layer. One
    ''' instance keeps one data layer, so Save writes to the table its last GetCFDIByUUID read.
    ''' </summary>
    Public Class CLS_gMaestraSAT_BAL
        Private ReadOnly m_DAL As New DataLayer.CLS_gMaestraSAT_DAL

        Public Function GetCFDIByUUID(UUID As String) As CLS_gMaestraInfo
            Return m_DAL.GetCFDIByUUID(UUID)
        End Function

        Public Function GetRelatedDocumentsFromAUUID(UUID As String) As List(Of CLS_gMaestraInfo)
            Return m_DAL.GetRelatedDocumentsFromAUUID(UUID)
        End Function

        Public Sub Save(gMaestraInfo As CLS_gMaestraInfo)
            m_DAL.Save(gMaestraInfo)
        End Sub

        Public Sub ActualizarAcuseSolicitudCancelacion(gMaestraInfo As CLS_gMaestraInfo)
            m_DAL.ActualizarAcuseSolicitudCancelacion(gMaestraInfo)
        End Sub

        ''' <summary>The field names are those of the caller's grid; the template sets its own columns.</summary>
        Public Function GetDTbyMesAñoCalculado2(Mes As String, Anio As Integer, IncludeCancelled As Boolean, Origen As String, Fields As CLS_gMaestraInfo.FieldNames, ByRef Connection As SqlClient.SqlConnection) As Boolean
            Return m_DAL.GetDTbyMesAñoCalculado2(Mes, Anio, IncludeCancelled, Origen, Connection)
        End Function

        Public Function GetComprobantesGuardata(Mes As String, Anio As Integer, IncludeCancelled As Boolean, Origen As String, Fields As CLS_gMaestraInfo.FieldNames, ByRef Connection As SqlClient.SqlConnection) As Boolean
            Return m_DAL.GetComprobantesGuardata(Mes, Anio, IncludeCancelled, Origen, Connection)
        End Function

        Public Function GetPagosAuditaNet(ByRef Connection As SqlClient.SqlConnection) As DataTable
            Return m_DAL.GetPagosAuditaNet(Connection)
        End Function

        Public Function GetPagosGuardata(ByRef Connection As SqlClient.SqlConnection) As DataTable
            Return m_DAL.GetPagosGuardata(Connection)
        End Function

        Public Function GetPagosCancelaciones(ByRef Connection As SqlClient.SqlConnection) As DataTable
            Return m_DAL.GetPagosCancelaciones(Connection)
        End Function

        Public Function GetNotasCreditoAuditaNet(Anio As Integer, Mes As Integer, ByRef Connection As SqlClient.SqlConnection) As DataTable
            Return m_DAL.GetNotasCreditoAuditaNet(Anio, Mes, Connection)
        End Function

        Public Function GetNotasCreditoGuardata(Anio As Integer, Mes As Integer, ByRef Connection As SqlClient.SqlConnection) As DataTable
            Return m_DAL.GetNotasCreditoGuardata(Anio, Mes, Connection)
        End Function

        Public Function GetNotasCreditoCancelaciones(ByRef Connection As SqlClient.SqlConnection) As DataTable
            Return m_DAL.GetNotasCreditoCancelaciones(Connection)
        End Function
    End Class
End Namespace
