' Stand-in for AuditaNET's business layer as part 001 calls it: the SAT master (gMaestraSAT) and its
' vouchers through Guardata's classes with the SAT book and column names, AuditaNET's general
' configuration (output file-name format) and its log of downloads, over the stand-in database.
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects

Namespace LORVAVEX.MINETRA.Satelites.AuditaNET.Core.EntityObjects
    Public Class CLS_gComprobanteSATFieldNames
        Inherits CLS_gComprobanteInfo.FieldNames
        Public Overrides ReadOnly Property UUID As String = "UUIDSAT"
        Public Overrides ReadOnly Property CfdiRelacionadoUUID As String = "CfdiRelacionadoUUIDSAT"
        Public Overrides ReadOnly Property CfdiRelacionadoTipoRelacion As String = "CfdiRelacionadoTipoRelacionSAT"
        Public Overrides ReadOnly Property FechaTimbrado As String = "FechaTimbradoSAT"
    End Class

    Public Class CLS_GeneralConfig_Info
        Public Property FormatOutputName As String
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.Satelites.AuditaNET.Core.EntityObjects.Complementos.Pagos
    Public Class CLS_PagoSATFieldsName
        Inherits CLS_Pago.FieldNames
        Public Overrides ReadOnly Property UUIDDoctoRel As String = "UUIDDoctoRelSAT"
    End Class

    Public Class CLS_DoctoRelacionadoSATFieldsName
        Inherits CLS_DoctoRelacionado.FieldNames
        Public Overrides ReadOnly Property IdDocumento As String = "IdDocumentoSAT"
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.Satelites.AuditaNET.Core.BusinessLayer
    ''' <summary>The SAT master: Guardata's master over book gMaestraSAT, column XMLSAT.</summary>
    Public Class CLS_gMaestraSAT_BAL
        Inherits Guardata.Core.BusinessLayer.CLS_gMaestraBAL
        Protected Overrides ReadOnly Property BookName As String = "gMaestraSAT"
        Protected Overrides ReadOnly Property Fields As CLS_gMaestraInfo.FieldNames = New EntityObjects.CLS_gMaestraSATFieldNames()
        Protected Overrides ReadOnly Property XmlColumn As String = "XMLSAT"
    End Class

    ''' <summary>The SAT vouchers (book gComprobanteSATENC). The class name keeps the maker's spelling.</summary>
    Public Class CLS_gComproanteSAT_BAL
        Inherits Guardata.Core.BusinessLayer.CLS_gComprobanteBAL
        Protected Overrides ReadOnly Property BookName As String = "gComprobanteSATENC"
        Protected Overrides ReadOnly Property MaestraColumn As String = "IdgMaestraSAT"
        Protected Overrides ReadOnly Property SelloColumn As String = "SelloCFDSAT"
    End Class

    Public Class CLS_ComplementosPagosSATBAL
        Inherits Guardata.Core.BusinessLayer.CLS_ComplementosPagosBAL
    End Class

    ''' <summary>AuditaNET's general configuration: the row of AuditaNETGeneralConfig; blank settings when none is saved.</summary>
    Public Class CLS_GeneralConfig_BAL
        Public Function GetGeneralConfigInfo() As EntityObjects.CLS_GeneralConfig_Info
            Dim table = SqlHelper.ExecuteDatatable("SELECT FormatOutputName FROM AuditaNETGeneralConfig", [GLOBAL].CONFIG.CONN_STRING_BOOK)
            Return New EntityObjects.CLS_GeneralConfig_Info With {.FormatOutputName = If(table.Rows.Count = 0 OrElse IsDBNull(table.Rows(0)(0)), String.Empty, table.Rows(0)(0).ToString())}
        End Function
    End Class

    ''' <summary>AuditaNET's log: one row of table Bitacora per event.</summary>
    Public Class CLS_Bitacora_BAL
        Public Shared Sub pushBitacoraSAT(Titulo As String, Archivo As String, Detalle As String, IdDocumento As Integer, Resultado As String, Origen As String, Observaciones As String)
            SqlHelper.ExecuteNonQuery("INSERT INTO Bitacora (Fecha, Usuario, Modulo, Titulo, Archivo, Detalle, IdDocumento, Resultado, Origen, Observaciones) VALUES (@Fecha, @Usuario, 'AuditaNET', @Titulo, @Archivo, @Detalle, @IdDocumento, @Resultado, @Origen, @Observaciones)",
                [GLOBAL].CONFIG.CONN_STRING_BOOK, New Dictionary(Of String, Object) From {{"@Fecha", Now}, {"@Usuario", If([GLOBAL].gUsuario Is Nothing, Nothing, [GLOBAL].gUsuario.Login)}, {"@Titulo", Titulo}, {"@Archivo", Archivo},
                {"@Detalle", Detalle}, {"@IdDocumento", IdDocumento}, {"@Resultado", Resultado}, {"@Origen", Origen}, {"@Observaciones", Observaciones}})
        End Sub
    End Class
End Namespace
