' Part 004 (Cancelaciones.Core): the SAT master's data layer on the stand-in database.
Imports LORVAVEX.MINETRA.Satelites.Cancelaciones.Core.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Cancelaciones.Core.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Cancelaciones.Core.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports Xunit

Public Class CancelacionesCoreTests
    Private Const SatRow As String = "INSERT INTO gMaestraSAT (Num_doc, AnioSAT, MesSAT, FechaTimbradoSAT, FechaFacturacionSAT, OrigenSAT, UUIDSAT, SerieSAT, FolioSAT, RFCEmisorSAT, RFCReceptorSAT, SubtotalSAT, IvaSAT, TotalSAT, TipoComprobanteSAT, TipoCambioSAT) VALUES "

    Public Sub New()
        NewDataFolder()
    End Sub

    <Fact>
    Public Sub GetCFDIByUUID_FindsTheSatRowAndFallsBackToGMaestra()
        Exec(SatRow & "(7, 2026, '03', '2026-03-02 10:00:00', '2026-03-01', 'Emitidas', 'AAA-SAT', 'F', '10', 'EMI010101AAA', 'REC010101BBB', 100, 16, 116, 'I', 1)")
        Exec("UPDATE gMaestraSAT SET FechaCancelacionSAT = '2026-03-05 09:00:00' WHERE Num_doc = 7")
        Exec("INSERT INTO gMaestra (NUM_DOC, Anio, Mes, FechaTimbrado, FechaFacturacion, Origen, UUID, Serie, Folio, Subtotal, Iva, Total, TipoCambio, Cancelado) VALUES (3, 2025, '12', '2025-12-05', '2025-12-05', 'Recibidas', 'BBB-GM', 'G', '5', 50, 8, 58, 1, 1)")
        Dim dal As New CLS_gMaestraSAT_DAL()

        Dim sat = dal.GetCFDIByUUID("AAA-SAT")
        Assert.Equal(7, sat.ID)
        Assert.Equal(116.0, sat.Total)
        Assert.Equal("EMI010101AAA", sat.RFCEmisor)
        Assert.Equal(New Date(2026, 3, 2, 10, 0, 0), sat.FechaTimbrado)
        Assert.Equal(New Date(2026, 3, 5, 9, 0, 0), sat.FechaCancelacion)

        Dim plain = dal.GetCFDIByUUID("BBB-GM")
        Assert.Equal(3, plain.ID)
        Assert.Equal("Recibidas", plain.Origen)
        Assert.True(plain.Cancelado)

        Dim ex = Assert.Throws(Of Exception)(Function() dal.GetCFDIByUUID("NADA"))
        Assert.Contains("No se encontró el CFDI con el folio fiscal: NADA", ex.Message)
    End Sub

    <Fact>
    Public Sub GetRelatedDocumentsFromAUUID_ListsTheDocumentsThatRelateIt_NewestFirst()
        Exec(SatRow & "(1, 2026, '01', '2026-01-10', '2026-01-10', 'Emitidas', 'NC-OLD', 'N', '1', 'E', 'R', 10, 0, 10, 'E', 1)")
        Exec(SatRow & "(2, 2026, '02', '2026-02-10', '2026-02-10', 'Emitidas', 'NC-NEW', 'N', '2', 'E', 'R', 20, 0, 20, 'E', 1)")
        Exec(SatRow & "(3, 2026, '02', '2026-02-11', '2026-02-11', 'Emitidas', 'OTHER', 'N', '3', 'E', 'R', 30, 0, 30, 'E', 1)")
        Exec("INSERT INTO gComprobanteSATENC (IdgMaestraSAT, CfdiRelacionadoUUIDSAT) VALUES (1, 'INV-1'), (2, 'INV-1'), (3, 'INV-2')")

        Dim related = New CLS_gMaestraSAT_DAL().GetRelatedDocumentsFromAUUID("INV-1")

        Assert.Equal({"NC-NEW", "NC-OLD"}, related.Select(Function(d) d.uuid).ToArray())
        Assert.Equal(20.0, related(0).Total)
    End Sub

    <Fact>
    Public Sub ActualizarAcuseSolicitudCancelacion_StoresTheAcuseWithItsQuotesAsDoubleQuotes()
        Exec(SatRow & "(9, 2026, '03', '2026-03-02', '2026-03-01', 'Emitidas', 'U-9', 'F', '9', 'E', 'R', 1, 0, 1, 'I', 1)")

        Call New CLS_gMaestraSAT_DAL().ActualizarAcuseSolicitudCancelacion(New CLS_gMaestraInfo With {.ID = 9, .AcuseCancelado = "<Acuse Fecha='2026-03-05'/>"})

        Assert.Equal("<Acuse Fecha=""2026-03-05""/>", Query("SELECT AcuseCanceladoSAT FROM gMaestraSAT WHERE Num_doc = 9").Rows(0)(0))
    End Sub
End Class
