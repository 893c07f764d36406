' Part 001 (Cancelaciones forms): the rules the forms rest on, through the forms' own code on the
' stand-ins. Modal message boxes are answered from a timer.
Imports System.IO
Imports System.Reflection
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.MINETRA.Satelites.Cancelaciones.WinForms.Forms
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports Xunit

Public Class CancelacionesFormsTests
    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic

    Public Sub New()
        NewDataFolder()
    End Sub

    Private Shared Function Member(target As Object, name As String) As Object
        Dim p = target.GetType().GetProperty(name, Flags)
        Return If(p IsNot Nothing, p.GetValue(target), target.GetType().GetField(name, Flags).GetValue(target))
    End Function

    Private Shared Function Invoke(target As Object, name As String, ParamArray args As Object()) As Object
        Try
            Return target.GetType().GetMethod(name, Flags).Invoke(target, args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>Runs the action and closes every message box it opens (a file dialog opens the file given); returns their texts.</summary>
    Private Shared Function AnsweringMessageBoxes(action As Action, Optional fileName As String = Nothing) As List(Of String)
        Dim texts As New List(Of String)
        Using timer As New Timer With {.Interval = 200}
            AddHandler timer.Tick, Sub()
                                       For Each f In Application.OpenForms.Cast(Of Form)().ToList()
                                           If f.GetType().Name.Contains("MessageBox") Then
                                               Dim body = f.GetType().GetField("msgbox_text", Flags)
                                               texts.Add(f.Text & ": " & If(body Is Nothing, "", CStr(body.GetValue(f))))
                                               f.Close()
                                           ElseIf fileName IsNot Nothing AndAlso f.Visible AndAlso TypeOf f.AcceptButton Is Button Then
                                               f.Controls.OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = fileName
                                               DirectCast(f.AcceptButton, Button).PerformClick()
                                           End If
                                       Next
                                   End Sub
            timer.Start()
            action()
        End Using
        Return texts
    End Function

    <Fact>
    Public Sub InternalCancellationData_RefusesBadMotivesAndTakesAValidEntry()
        Using form As New InternalCancellationDataForm With {.gMaestraInfo = New CLS_gMaestraInfo With {.uuid = "A1", .Serie = "F", .Folio = "1"}}
            Dim motive = CType(Member(form, "motivoCancelacionButtonEdit"), Control)
            Dim substitution = CType(Member(form, "FolioSustitucionTextEdit"), Control)
            Dim folio = CType(Member(form, "FolioSAPTextEdit"), Control)
            Dim comment = CType(Member(form, "ComentarioTextEdit"), Control)

            motive.Text = "05" : folio.Text = "ERP-9"
            Assert.Contains("solo permite las claves", Assert.ThrowsAny(Of Exception)(Function() Invoke(form, "FormIsValid")).Message)
            motive.Text = "01" : substitution.Text = ""
            Assert.Contains("UUID sustitución no puede estar vacío", Assert.ThrowsAny(Of Exception)(Function() Invoke(form, "FormIsValid")).Message)
            substitution.Text = "no-es-un-uuid"
            Assert.Contains("no cumple con el patrón", Assert.ThrowsAny(Of Exception)(Function() Invoke(form, "FormIsValid")).Message)
            substitution.Text = "0a1b2c3d-0000-4abc-8def-0123456789AB" : folio.Text = "  "
            Assert.Contains("Folio de cancelación Interna no puede estar vacío", Assert.ThrowsAny(Of Exception)(Function() Invoke(form, "FormIsValid")).Message)

            folio.Text = "ERP-9" : comment.Text = "Error en el RFC"
            Dim shown = AnsweringMessageBoxes(Sub() Invoke(form, "SaveBarButtonItem_ItemClick", Nothing, Nothing))
            Assert.Empty(shown)
            Assert.Equal("01", form.motivoCancelacionSAT)
            Assert.Equal("0a1b2c3d-0000-4abc-8def-0123456789AB", form.uuidSustitucionSAT)
            Assert.Equal("ERP-9", form.folioCancelacionERP)
            Assert.Equal("Error en el RFC", form.motivoCancelacionERP)
        End Using
    End Sub

    <Fact>
    Public Sub ChangeConfig99Connection_SwitchesConfigToAProjectOfProjectsSys()
        Dim folder = Environment.GetEnvironmentVariable("CANCELANET_DATA")
        File.WriteAllText(Path.Combine(folder, "Projects.sys"),
            "<NewDataSet><Project><Id>7</Id><ConfigurationName>Sucursal Norte</ConfigurationName><EbookServer>srv</EbookServer><EbookUser>u</EbookUser><EbookPassword>p</EbookPassword>" &
            "<EbookDatabase>NorteBook</EbookDatabase><EstuderDatabase>NorteEstuder</EstuderDatabase><PasswordDatabase>NortePass</PasswordDatabase><LicenseSerial>S-7</LicenseSerial></Project></NewDataSet>")
        Dim previous = Environment.CurrentDirectory
        Environment.CurrentDirectory = folder
        Try
            Using form As New CancelacionResponseForm()
                Assert.False(form.ChangeConfig99Connection(8))
                Assert.Equal("1", [GLOBAL].CONFIG.ProjectCode)

                Assert.True(form.ChangeConfig99Connection(7))
                With [GLOBAL].CONFIG
                    Assert.Equal("7", .ProjectCode)
                    Assert.Equal("Sucursal Norte", .ProjectName)
                    Assert.Equal("NorteBook", DataAccess.SqlHelper.DatabaseName(.CONN_STRING_BOOK))
                    Assert.Equal("NorteEstuder", DataAccess.SqlHelper.DatabaseName(.CONN_STRING_SIST))
                    Assert.Equal("NortePass", DataAccess.SqlHelper.DatabaseName(.CONN_STRING_PASS))
                    Assert.Equal("S-7", .LicenseSerial)
                End With
            End Using
        Finally
            Environment.CurrentDirectory = previous
        End Try
    End Sub

    <Theory>
    <InlineData("Vigente", "", "VIGENTE")>
    <InlineData("No Encontrado", "", "NO_ENCONTRADO")>
    <InlineData("Cancelado", "Cancelado sin aceptación", "CANCELADO")>
    Public Sub VerifySAT_StoresTheSatStatusAsVigenteNoEncontradoOrCancelado(estado As String, estatusCancelacion As String, expected As String)
        If estado <> "No Encontrado" Then Exec(String.Format("INSERT INTO SATCfdiStatus VALUES ('U-1', 'EKU9003173C9', 'REC010101BBB', 116, '{0}', 'Cancelable sin aceptación', '{1}')", estado, estatusCancelacion))
        Exec("INSERT INTO eFactCancelacion (NUM_DOC, Tipo, UUID, RFCEmisor, RFCReceptor, Total, EstatusCancelacion, FechaSolicitud) VALUES (1, 0, 'U-1', 'EKU9003173C9', 'REC010101BBB', 116, 6, '2026-03-01')")
        Using form As New xCNR100012 With {._TipoComprobante = 0}
            form.LoadXMLConfig()
            Dim table As New DataTable()
            table.Columns.Add("UUID")
            table.Columns.Add("RFCEmisor")
            table.Rows.Add("U-1", "EKU9003173C9")
            CType(Member(form, "ComprobantesGridControl"), DevExpress.XtraGrid.GridControl).DataSource = table

            Dim shown = AnsweringMessageBoxes(Sub() form.VerifySAT(0))

            Assert.True(shown.Any(Function(t) t.Contains("Estado: " & estado)), String.Join(" | ", shown))
            Dim row = Query("SELECT Estatus, FechaCancelacion FROM eFactCancelacion WHERE NUM_DOC = 1").Rows(0)
            Assert.Equal(expected, row("Estatus"))
            Assert.Equal(expected = "CANCELADO", Not IsDBNull(row("FechaCancelacion")) AndAlso CDate(row("FechaCancelacion")).Date = Today)
        End Using
    End Sub

    <Fact>
    Public Sub CancelarComprobantes_LoadsAnExcelFileWithBlankCells_AndMarksTheRowsThatCannotBeCancelled()
        Dim file = Path.Combine(Environment.GetEnvironmentVariable("CANCELANET_DATA"), "cancelar.xlsx")
        Dim rows = {"FechaEmision|FechaTimbrado|Serie|Folio|RFCEmisor|RFCReceptor|UUID|Total|MotivoSAT|FolioSustitucion",
                    "2026-03-01|2026-03-01|F|1|EKU9003173C9|XAXX010101000|0a1b2c3d-0000-4abc-8def-0123456789ab|116|02|",
                    "2026-03-01|2026-03-01|F|2|EKU9003173C9|XAXX010101000|0a1b2c3d-0000-4abc-8def-0123456789ac|116|01|",
                    "2026-03-01|2026-03-01|F|3||XAXX010101000|0a1b2c3d-0000-4abc-8def-0123456789ad|116|02|",
                    "2026-03-01|2026-03-01|F|4|EKU9003173C9|XAXX010101000|0a1b2c3d-0000-4abc-8def-0123456789aeX|116|02|"}
        Using wb As New ClosedXML.Excel.XLWorkbook()
            Dim ws = wb.Worksheets.Add("Hoja1")
            For r = 0 To rows.Length - 1
                Dim values = rows(r).Split("|"c)
                For c = 0 To values.Length - 1
                    If values(c) <> "" Then ws.Cell(r + 1, c + 1).Value = values(c) ' blank cells stay blank
                Next
            Next
            wb.SaveAs(file)
        End Using
        Using form As New CancelaNET.Forms.CancelarComprobantesForm()
            form.Show()
            Dim shown = AnsweringMessageBoxes(Sub() Invoke(form, "CargarExcelBarButtonItem_ItemClick", Nothing, Nothing), file)

            Assert.Empty(shown)
            Dim table = CType(CType(Member(form, "DataGridControl"), DevExpress.XtraGrid.GridControl).DataSource, DataTable)
            Assert.Equal({"", "Se requiere ingresar el Folio de Sustitución", "Se requiere ingresar el RFC Emisor", "UUID no valido"}, table.Rows.Cast(Of DataRow).Select(Function(r) r("Observaciones").ToString()))
            Assert.Equal({True, False, False, False}, table.Rows.Cast(Of DataRow).Select(Function(r) CBool(r("IsValid"))))
        End Using
    End Sub
End Class
