' Part 002 (CancelaNET.exe): the menu options as Sub Main runs them, through
' CLS_MenuOption.PerformOption on the stand-ins. Message boxes and dialogs are answered from a timer.
Imports System.IO
Imports LORVAVEX.PROCNASA
Imports Xunit

Public Class MenuOptionTests
    Public Sub New()
        NewDataFolder()
        ' Mono keeps a form closed while it loads (an automatic run) in Application.OpenForms; each test starts without it, as a new process would.
        For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.IsDisposed).ToList()
            GetType(Application).GetMethod("RemoveForm", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).Invoke(Nothing, {f})
        Next
    End Sub

    ''' <summary>
    ''' Performs the option and answers what it opens: a message box is recorded and answered Yes
    ''' (else closed), any other window is given to inspect and closed. Returns the texts seen.
    ''' </summary>
    Private Shared Function Perform(key As String, parameters As String(), Optional inspect As Action(Of Form) = Nothing) As List(Of String)
        Dim seen As New List(Of String)
        Using timer As New Timer With {.Interval = 250}
            AddHandler timer.Tick,
                Sub()
                    For Each f In Application.OpenForms.Cast(Of Form)().ToList()
                        If Not f.Visible Then Continue For
                        seen.Add(f.Name & ": " & AllText(f))
                        If Not f.GetType().Name.Contains("MessageBox") AndAlso inspect IsNot Nothing Then inspect(f)
                        Dim yes = Descendants(f).OfType(Of Button)().FirstOrDefault(Function(b) b.DialogResult = DialogResult.Yes OrElse {"YES", "SÍ", "SI"}.Contains(b.Text.Replace("&", "").ToUpper()))
                        If yes IsNot Nothing Then yes.PerformClick() Else f.Close()
                    Next
                End Sub
            timer.Start()
            Dim menuOption As New CancelaNET.Classes.CLS_MenuOption(key) With {.ParameterList = parameters.ToList()}
            menuOption.PerformOption()
        End Using
        Return seen
    End Function

    Friend Shared Function Descendants(c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control)().SelectMany(Function(x) {x}.Concat(Descendants(x)))
    End Function

    ''' <summary>The window's texts; a message box (Mono's MessageBoxForm) keeps its message in a field.</summary>
    Private Shared Function AllText(f As Form) As String
        Dim fields = f.GetType().GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Where(Function(x) x.FieldType Is GetType(String)).Select(Function(x) CStr(x.GetValue(f)))
        Return String.Join(" ", {f.Text}.Concat(fields).Concat(Descendants(f).Select(Function(c) c.Text)))
    End Function

    Private Shared Sub Request(uuid As String, estatus As Integer)
        Exec(String.Format("INSERT INTO eFactCancelacion (Tipo, UUID, RFCEmisor, RFCReceptor, Total, EstatusCancelacion, FolioSerie, FolioNumber, FechaSolicitud) VALUES (1, '{0}', 'PRO010101AAA', 'EKU9003173C9', 116, {1}, 'F', '7', '2026-03-01')", uuid, estatus))
        Exec(String.Format("INSERT INTO SATCfdiStatus VALUES ('{0}', 'PRO010101AAA', 'EKU9003173C9', 116, 'Vigente', 'Cancelable con aceptación', 'En proceso')", uuid))
    End Sub

    <Theory>
    <InlineData("ZZZ", "", "No existe la opción: ZZZ")>
    <InlineData("PCAN", "", "Falta parámetro: 0 - Facturak, 1 - ValidaNet")>
    <InlineData("ACPT", "U-1", "No se recibieron los parámetros necesarios: UUID, ProjectId")>
    <InlineData("RCZR", "U-1 X", "Se esperaba un valor numérico como parámetro: ProjectId")>
    <InlineData("CCFD", "A B X U-1", "El parametro [Total] no es válido.")>
    <InlineData("REP", "", "Falta parámetro [TipoComprobante].")>
    <InlineData("VERXML", "1,2 U-1", "No se cargaron los parámetros correctos.")>
    Public Sub Options_CheckTheirParametersFirst(key As String, parameters As String, message As String)
        Dim seen = Perform(key, parameters.Split({" "c}, StringSplitOptions.RemoveEmptyEntries))
        Assert.Contains(seen, Function(t) t.Contains(message))
    End Sub

    <Fact>
    Public Sub Acpt_RefusesARequestNotPendingSignatureAndAcceptsOneThatIs()
        Request("U-6", 6)
        Request("U-7", 7)
        Assert.Contains(Perform("ACPT", {"U-6", "0"}), Function(t) t.Contains("no se encuentra en proceso de cancelación"))
        Assert.Equal("En proceso", Query("SELECT EstatusCancelacion FROM SATCfdiStatus WHERE UUID = 'U-6'").Rows(0)(0))

        Dim seen = Perform("ACPT", {"U-7", "0"})
        Assert.Contains(seen, Function(t) t.Contains("ACEPTAR la cancelación del comprobante Serie: F Folio: 7"))
        Assert.Contains(seen, Function(t) t.Contains("Respuesta enviada correctamente."))
        Assert.Equal("Cancelado", Query("SELECT Estado FROM SATCfdiStatus WHERE UUID = 'U-7'").Rows(0)(0))
        Assert.Equal("CANCELADO", Query("SELECT Estatus FROM eFactCancelacion WHERE UUID = 'U-7'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub Ccfd_ShowsTheStatusTheSatKeeps()
        Request("U-9", 6)
        Dim seen = Perform("CCFD", {"PRO010101AAA", "EKU9003173C9", "116", "U-9"})
        Assert.Contains(seen, Function(t) t.Contains("Estado: Vigente") AndAlso t.Contains("EstatusCancelacion: En proceso"))
    End Sub

    <Fact>
    Public Sub VerXml_ShowsTheXmlOfTheModuleInTheMap()
        Const xml = "<cfdi:Comprobante xmlns:cfdi=""http://www.sat.gob.mx/cfd/4"" Serie=""F"" Folio=""12"" Total=""116.00""/>"
        Exec("INSERT INTO gMaestra (NUM_DOC, UUID, XML) VALUES (1, 'U-X', '" & xml & "')")
        Dim shown As String = Nothing
        ' "1" has no project and is skipped; Guardata (2) reads the project in force (0).
        Perform("VERXML", {"1|2,0", "U-X", "0", "2", "False"}, Sub(f) shown = AllText(f))
        Assert.Contains("Folio=""12""", shown)
        Assert.Contains(Perform("VERXML", {"2,0|2,0", "U-X", "0", "2", "False"}), Function(t) t.Contains("PerformOptionVerXml"))
        Assert.Contains(Perform("VERACUSE", {"2,0", "U-X", "0", "2", "False"}), Function(t) t.Contains("No se encontró el acuse de cancelación del comprobante U-X"))
    End Sub

    <Fact>
    Public Sub I_ListsTheSupportingDocumentsOfTheUuid()
        Exec("INSERT INTO SupportDocument (NUM_DOC, UUID, Document, Description) VALUES (1, 'U-S', 'contrato.pdf', 'Contrato'), (2, 'U-S', 'orden.pdf', 'Orden'), (3, 'U-T', 'otro.pdf', 'Otro')")
        Dim documents As IEnumerable(Of Object) = Nothing
        Perform("I", {"U-S"}, Sub(f) documents = CType(Descendants(f).OfType(Of DevExpress.XtraGrid.GridControl)().First().DataSource, IEnumerable).Cast(Of Object)().ToList())
        Assert.Equal({"contrato.pdf", "orden.pdf"}, documents.Select(Function(d) CStr(CallByName(d, "Document", CallType.Get))))
    End Sub

    <Fact>
    Public Sub Pcanb_SelectsTheProjectOfTheMarkerBeforeOpeningTheResponseScreen()
        File.WriteAllText(Path.Combine(Environment.GetEnvironmentVariable("CANCELANET_DATA"), "Projects.sys"),
            "<Projects><Project><Id>5</Id><ConfigurationName>Sucursal</ConfigurationName><EbookDatabase>CancelaBook</EbookDatabase><EstuderDatabase>CancelaEstuder</EstuderDatabase><PasswordDatabase>CancelaPass</PasswordDatabase></Project></Projects>")
        Dim previous = Environment.CurrentDirectory
        Environment.CurrentDirectory = Environment.GetEnvironmentVariable("CANCELANET_DATA")
        Try
            Dim opened As String = Nothing
            Perform("PCANB", {"0", "x", "[ProjectId=5]"}, Sub(f) opened = f.GetType().Name)
            Assert.Equal("CancelacionResponseForm", opened)
            Assert.Equal("5", CStr([GLOBAL].CONFIG.ProjectCode))
            Assert.Equal("Sucursal", [GLOBAL].CONFIG.ProjectName)

            Assert.False(CancelaNET.MOD_Funciones.ChangeConfig99Connection(8))
            Assert.True(CancelaNET.MOD_Funciones.ChangeConfig99Connection(5))
        Finally
            Environment.CurrentDirectory = previous
        End Try
    End Sub

    ''' <summary>Series CANC and CONS at those folios, a CFDI 4.0 configuration with folios bought and a certificate in force, and a client's request U-n the SAT holds with that status.</summary>
    Private Shared Sub ReadyToConsult(canc As Integer, cons As Integer, n As Integer, estado As String, estatusCancelacion As String)
        Exec(String.Format("INSERT INTO Series (Serie, Folio) VALUES ('CANC', {0}), ('CONS', {1})", canc, cons))
        Exec("INSERT INTO GeneralConfig (NUM_DOC, CFDIEnProduccion, CFDVersion, PSECFDI) VALUES (1, 1, 4, 0)")
        Exec("INSERT INTO FoliosControl (NUM_DOC, FoliosComprados, FolioConsumidos) VALUES (1, 10, 0)")
        Exec("INSERT INTO Certificados (NUM_DOC, PfxFile, FechaInicial, FechaFinal) VALUES (1, 'csd.pfx', '2000-01-01', '2100-01-01')")
        ClientRequest(n, estado, estatusCancelacion)
    End Sub

    Private Shared Sub ClientRequest(n As Integer, estado As String, estatusCancelacion As String)
        Exec(String.Format("INSERT INTO eFactCancelacion (NUM_DOC, Tipo, UUID, RFCEmisor, RFCReceptor, Total, EstatusCancelacion, FolioSerie, FolioNumber, FechaSolicitud) VALUES ({0}, 0, 'U-{0}', 'EKU9003173C9', 'CLI010101AAA', 232, 6, 'A', '{0}', '2026-12-01')", n))
        Exec(String.Format("INSERT INTO SATCfdiStatus VALUES ('U-{0}', 'EKU9003173C9', 'CLI010101AAA', 232, '{1}', 'Cancelable con aceptación', '{2}')", n, estado, estatusCancelacion))
    End Sub

    <Fact>
    Public Sub PcanbAutostart_AsksTheSatForTheClientsAnswersAndStoresThem()
        ReadyToConsult(0, 0, 50, "Cancelado", "Cancelado con aceptación")

        Perform("PCANB", {"0", "AUTOSTART"})

        Dim row = Query("SELECT Estatus, EstatusCancelacion FROM eFactCancelacion WHERE UUID = 'U-50'").Rows(0)
        Assert.Equal("CANCELADO", row("Estatus"))
        Assert.Equal(CLng(LORVAVEX.MINETRA.Satelites.Facturak.CLS_ComprobanteInfo.eEstatusCancelacion.Cancelado_Con_Aceptacion_De_Prov), row("EstatusCancelacion"))
    End Sub

    <Fact>
    Public Sub Chk_CreatesBooksSeriesPacDefaultsTemplateAndProcedureThenStopsAtTheCatalogue()
        Dim previous = Threading.Thread.CurrentThread.CurrentCulture
        ' The catalogue step reads the short date as dd/MM/yyyy.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("es-MX")
        Try
            For Each kept In {"CREATE", "ALTER"}
                Assert.Contains(Perform("CHK", {}), Function(t) t.Contains("ExecuteCHK: SaveCatalog: SaveCatalog: Save MotivoCancelacion: TruncateBookTable"))
                ' The schema's 19 books and FoliosConsumidos, TipoOperacion and MotivoCancelacion.
                Assert.Equal(22L, Query("SELECT COUNT(*) FROM dbCONF_BLOQ").Rows(0)(0))
                Assert.Equal("CA CAE", String.Join(" ", Query("SELECT Serie FROM Series ORDER BY Serie").Rows.Cast(Of DataRow)().Select(Function(r) r(0))))
                Assert.Equal(1L, Query("SELECT COUNT(*) FROM ConfiguracionPac").Rows(0)(0))
                Assert.Equal(1L, Query("SELECT COUNT(*) FROM dbMAILTEMPLATES").Rows(0)(0))
                Assert.StartsWith(kept & " PROCEDURE", CStr(Query("SELECT Text FROM dbPROCEDURES WHERE Name = 'SP_CancelaNet_CancelacionesPendientes'").Rows(0)(0)))
            Next
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = previous
        End Try
    End Sub

    <Fact>
    Public Sub Mcan_ConsultsWithTheSeriesNextFoliosAndAdvancesThem()
        ReadyToConsult(120, 340, 50, "Cancelado", "Cancelado con aceptación")
        ClientRequest(51, "Vigente", "En proceso")

        Perform("MCAN", {"0"})

        Assert.Equal({"50 CANC 120", "51 CONS 340"}, Query("SELECT NUM_DOC || ' ' || FolioSerie_ || ' ' || FolioNumber_ FROM eFactCancelacion_DET ORDER BY NUM_DOC").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))))
        Assert.Equal({"CANCELADO", ""}, Query("SELECT IFNULL(Estatus, '') FROM eFactCancelacion ORDER BY NUM_DOC").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))))
        Assert.Equal({121L, 341L}, Query("SELECT Folio FROM Series ORDER BY Serie").Rows.Cast(Of DataRow).Select(Function(r) CLng(r(0))))
        Assert.Equal(2L, Query("SELECT FolioConsumidos FROM FoliosControl").Rows(0)(0))
    End Sub
End Class
