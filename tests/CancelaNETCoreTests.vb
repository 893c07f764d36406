' Part 003 (CancelaNET core): the outside server's entry, the bulk cancellation through the PAC and
' the supporting documents, on the stand-in database and the SAT/PAC stand-in.
Imports System.IO
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.BackgroundTask
Imports LORVAVEX.MINETRA.Satelites.CancelaNET
Imports LORVAVEX.MINETRA.Satelites.CancelaNET.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.CancelaNET.EntityObjects
Imports Xunit

Public Class CancelaNETCoreTests
    Private ReadOnly Folder As String

    Public Sub New()
        Folder = NewDataFolder()
    End Sub

    Private Shared Sub SatHolds(uuid As String, estado As String, esCancelable As String, Optional estatusCancelacion As String = "")
        Exec(String.Format("INSERT INTO SATCfdiStatus (UUID, RFCEmisor, RFCReceptor, Total, Estado, EsCancelable, EstatusCancelacion) VALUES ('{0}', 'EMI010101AAA', 'REC010101BBB', 116, '{1}', '{2}', '{3}')", uuid, estado, esCancelable, estatusCancelacion))
    End Sub

    Private Function Execute(args As String) As BusinessLayer.CLS_ServerZeroClient.Response
        Return New CLS_Execute().ExecuteOption("1", args, Folder)
    End Function

    <Fact>
    Public Sub ExecuteOption_AnswersFalse_ForAnUnknownUser_EvenBeforeAnySettingsAreRead()
        [GLOBAL].CONFIG = Nothing

        Dim response = Execute("nadie secreto CNACUSESAUTO 0 7")

        Assert.False(response.OK)
        Assert.Equal("El usuario especificado no existe, favor de verificar los datos.", response.Description)
        Assert.Contains("<Campo1>0</Campo1>", response.Data)
        Assert.Equal("CancelaBook", SqlHelperName([GLOBAL].CONFIG.CONN_STRING_BOOK))
    End Sub

    Private Shared Function SqlHelperName(cs As String) As String
        Return DataAccess.SqlHelper.DatabaseName(cs)
    End Function

    <Fact>
    Public Sub ExecuteOption_AnswersFalse_ForAnUnknownOption()
        Dim response = Execute("admin admin NOEXISTE")

        Assert.False(response.OK)
        Assert.Equal("No se encontró la opción [NOEXISTE].", response.Description)
    End Sub

    <Fact>
    Public Sub CNACUSESAUTO_StoresTheSatStatusOfThePeriodsIssuedCancellations()
        SatHolds("U-VIG", "Vigente", "Cancelable con aceptación", "En proceso")
        Dim today = Date.Today.ToString("yyyy-MM-dd")
        Exec("INSERT INTO eFactCancelacion (NUM_DOC, Tipo, RFCEmisor, RFCReceptor, UUID, Total, EstatusCancelacion, FechaSolicitud) VALUES " &
             $"(1, 0, 'EMI010101AAA', 'REC010101BBB', 'U-VIG', 116, 6, '{today}'), (2, 0, 'EMI010101AAA', 'REC010101BBB', 'U-NADA', 116, 6, '{today}'), (3, 1, 'EMI010101AAA', 'REC010101BBB', 'U-REC', 116, 6, '{today}')")

        Dim response = Execute("admin admin CNACUSESAUTO 0 7")

        Assert.True(response.OK, response.Description)
        Assert.Equal({"VIGENTE", "NO ENCONTRADO", ""}, Query("SELECT Estatus FROM eFactCancelacion ORDER BY NUM_DOC").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString()).ToArray())
    End Sub

    ''' <summary>The company, its certificate, the PAC account, series CONSREC and the configuration a cancellation needs.</summary>
    Private Shared Sub ReadyToCancel(production As Boolean)
        Exec($"INSERT INTO GeneralConfig (NUM_DOC, CFDIEnProduccion, CFDVersion, PSECFDI) VALUES (1, {If(production, 1, 0)}, 40, 0)")
        Exec("UPDATE Compania SET Rfc = 'EMI010101AAA' WHERE NUM_DOC = 1")
        Exec($"INSERT INTO Certificados (NUM_DOC, PfxFile, PfxPassword, FechaInicial, FechaFinal) VALUES (1, 'csd.pfx', 'clave', '{Date.Today.AddYears(-1):yyyy-MM-dd}', '{Date.Today.AddYears(1):yyyy-MM-dd}')")
        Exec("INSERT INTO ConfiguracionPac (NUM_DOC, UsuarioPAC, PasswordPAC) VALUES (1, 'pac', 'secreto')")
        Exec("INSERT INTO Series (NUM_DOC, Serie, Folio) VALUES (1, 'CONSREC', 0)")
    End Sub

    Private Shared Function Rows(ParamArray items As String()()) As List(Of DataRow)
        Dim t As New DataTable()
        For Each c In {"UUID", "MotivoSAT", "FechaEmision", "FechaTimbrado", "Serie", "Folio", "RFCEmisor", "RFCReceptor", "Total", "FolioSustitucion"}
            t.Columns.Add(c)
        Next
        t.Columns.Add("IsValid", GetType(Boolean))
        For Each i In items
            t.Rows.Add(i(0), i(1), "2026-03-01", "2026-03-01", "F", "1", "", "REC010101BBB", "116", "", True)
        Next
        Return t.Rows.Cast(Of DataRow).ToList()
    End Function

    Private Shared Function Steps(rows As List(Of DataRow)) As List(Of CLS_BackgroundResponseInfo)
        Dim fired As New List(Of CLS_BackgroundResponseInfo)
        Dim callback As New CLS_BackgroundCallBack
        AddHandler callback.GralCallBack, Sub(s, e) fired.Add(e.Response)
        Call New CLS_ComprobantesACancelar_BAL().CancelacionMasiva(rows, callback, "02", "")
        Return fired
    End Function

    <Fact>
    Public Sub CancelacionMasiva_CancelsVigenteCfdisThroughThePac_AndRefusesAMotiveOutsideTheCatalogue()
        ReadyToCancel(production:=True)
        SatHolds("U-SIN", "Vigente", "Cancelable sin aceptación")
        SatHolds("U-CON", "Vigente", "Cancelable con aceptación")
        SatHolds("U-MAL", "Vigente", "Cancelable sin aceptación")

        Dim fired = Steps(Rows({"U-SIN", ""}, {"U-CON", "Motivo 3"}, {"U-MAL", "05"}))

        Dim bal As New CLS_ComprobantesACancelar_BAL
        Dim cancelled = bal.GetEntityObject("U-SIN")
        Assert.True(cancelled.Cancelado)
        Assert.Equal("Cancelado sin aceptación", cancelled.EstatusCancelacion)
        Assert.Equal("EMI010101AAA", cancelled.RFCEmisor)
        Assert.Contains("<UUID>U-SIN</UUID>", cancelled.Acuse)
        Dim waiting = bal.GetEntityObject("U-CON")
        Assert.Equal({"03", "Vigente", "En proceso"}, {waiting.MotivoSAT, waiting.Estatus, waiting.EstatusCancelacion})
        Assert.Equal({"Cancelado", "Vigente", "Vigente"}, Query("SELECT Estado FROM SATCfdiStatus ORDER BY UUID DESC").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString()).ToArray())
        Assert.Null(bal.GetEntityObject("U-MAL"))
        Assert.Contains("Motivo de cancelación 05 no se encuentra en el catalogo", fired.Single(Function(f) f.StepCustom = "ROWMESSAGE").StrValue)
        Assert.Equal("FINISHED", fired.Last(Function(f) f.StepCustom <> "HIDELOADING").StepCustom)
        Assert.Equal({"U-CON"}, bal.GetVigentes().Rows.Cast(Of DataRow).Select(Function(r) r("UUID").ToString()).ToArray())
    End Sub

    <Fact>
    Public Sub CancelacionMasiva_InTestMode_OnlyQueriesTheSat()
        ReadyToCancel(production:=False)
        SatHolds("U-SIN", "Vigente", "Cancelable sin aceptación")

        Steps(Rows({"U-SIN", "02"}))

        Dim info = New CLS_ComprobantesACancelar_BAL().GetEntityObject("U-SIN")
        Assert.Equal("Sin respuesta de cancelación. (Modo Prueba)", info.Observaciones)
        Assert.False(info.Cancelado)
        Assert.Equal("Vigente", Query("SELECT Estado FROM SATCfdiStatus").Rows(0)(0))
    End Sub
End Class
