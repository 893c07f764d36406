' Stand-in for the maker's eBook reports as part 001 calls them: the report catalogue (table
' dbREPORTES: name, Crystal file), the report runner (CLS_Report: loads the report's .rpt through
' the Crystal stand-in, which writes a plain PDF naming the file and its parameters, and opens it)
' and the QR rows a printed CFDI reads (table QRCodes: the SAT's verification text of a CFDI).
Imports System.Globalization
Imports System.IO
Imports CrystalDecisions.CrystalReports.Engine
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess

Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects
    Partial Public Class CLS_ReportInfo
        Public Property Id As Integer
        Public Property Name As String
        Public Property RptFile As String
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
    Partial Public Class CLS_ReportBAL
        ''' <summary>The report of that name, or Nothing.</summary>
        Public Function GetReport(Name As String) As EntityObjects.CLS_ReportInfo
            Return Find("Name = @Value", Name)
        End Function

        Public Function GetReportById(Id As Integer) As EntityObjects.CLS_ReportInfo
            Return Find("Id = @Value", Id)
        End Function

        ''' <summary>The absolute path of the report's Crystal file in the given folder.</summary>
        Public Function GetRPTFilePath(Folder As String, ReportId As Integer) As String
            Dim info = GetReportById(ReportId)
            If info Is Nothing Then Throw New Exception(String.Format("No existe el reporte {0}.", ReportId))
            Return Path.Combine(Folder, info.RptFile)
        End Function

        Private Function Find(filter As String, value As Object) As EntityObjects.CLS_ReportInfo
            Dim table = SqlHelper.ExecuteDatatable("SELECT Id, Name, RptFile FROM dbREPORTS WHERE " & filter, [GLOBAL].CONFIG.CONN_STRING_BOOK, New Dictionary(Of String, Object) From {{"@Value", value}})
            If table.Rows.Count = 0 Then Return Nothing
            Return New EntityObjects.CLS_ReportInfo With {.Id = Convert.ToInt32(table.Rows(0)(0)), .Name = table.Rows(0)(1).ToString(), .RptFile = table.Rows(0)(2).ToString()}
        End Function
    End Class

    ''' <summary>Runs a report of the catalogue: its .rpt (folder RPT beside the program) with the parameter @gMaestraIds.</summary>
    Public Class CLS_Report
        Public Property connectionString As String

        ''' <summary>Where PerformReport writes its PDF; the temporary folder unless set.</summary>
        Public Property OutputFolder As String = Path.GetTempPath()

        Public Shared Function LoadRPT(FilePath As String, Parameters As Object) As ReportDocument
            Dim report As New ReportDocument()
            report.Load(FilePath)
            Return report
        End Function

        ''' <summary>
        ''' Exports the report with its first parameter as @gMaestraIds to a PDF and, for mode 0
        ''' (preview), opens it. Returns the PDF's path.
        ''' </summary>
        Public Function PerformReport(ReportId As Integer, Parameters As ArrayList, Mode As Integer) As String
            Dim rpt = New CLS_ReportBAL().GetRPTFilePath(Path.Combine(Windows.Forms.Application.StartupPath, "RPT"), ReportId)
            Dim pdf = Path.Combine(OutputFolder, String.Format("{0}_{1:yyyyMMddHHmmssfff}.pdf", Path.GetFileNameWithoutExtension(rpt), Now))
            Using report = LoadRPT(rpt, Nothing)
                If Parameters IsNot Nothing AndAlso Parameters.Count > 0 Then report.SetParameterValue("@gMaestraIds", Parameters(0))
                report.ExportToDisk(CrystalDecisions.Shared.ExportFormatType.PortableDocFormat, pdf)
            End Using
            If Mode = 0 Then
                Try
                    Process.Start(pdf)
                Catch ex As Exception
                    Throw New Exception(String.Format("El reporte se guardó en {0} pero no se pudo abrir: {1}", pdf, ex.Message))
                End Try
            End If
            Return pdf
        End Function
    End Class

    ''' <summary>The QR rows a printed CFDI reads: one row of QRCodes per document type and id, holding the SAT's verification text.</summary>
    Public Class CLS_QRCodeBAL
        Public Sub BuildAndInsertQRCode(TypeId As Integer, Id As Integer, Total As Double, TipoCambio As Double, Version As String, SelloCFD As String, RFCEmisor As String, RFCReceptor As String, UUID As String, Decimals As Integer)
            Dim sello = If(SelloCFD, "")
            Dim text = String.Format(CultureInfo.InvariantCulture, "https://verificacfdi.facturaelectronica.sat.gob.mx/default.aspx?id={0}&re={1}&rr={2}&tt={3}&fe={4}",
                                     UUID, RFCEmisor, RFCReceptor, Math.Round(Total * If(TipoCambio > 0, TipoCambio, 1), Decimals).ToString("0." & New String("0"c, Math.Max(Decimals, 1)), CultureInfo.InvariantCulture),
                                     If(sello.Length > 8, sello.Substring(sello.Length - 8), sello))
            DeleteQRCode(TypeId, Id)
            SqlHelper.ExecuteNonQuery("INSERT INTO QRCodes (TipoId, DocumentoId, Version, Texto) VALUES (@TipoId, @DocumentoId, @Version, @Texto)", [GLOBAL].CONFIG.SystemConnectionString,
                                      New Dictionary(Of String, Object) From {{"@TipoId", TypeId}, {"@DocumentoId", Id}, {"@Version", Version}, {"@Texto", text}})
        End Sub

        Public Sub DeleteQRCode(TypeId As Integer, Id As Integer)
            SqlHelper.ExecuteNonQuery("DELETE FROM QRCodes WHERE TipoId = @TipoId AND DocumentoId = @DocumentoId", [GLOBAL].CONFIG.SystemConnectionString,
                                      New Dictionary(Of String, Object) From {{"@TipoId", TypeId}, {"@DocumentoId", Id}})
        End Sub
    End Class
End Namespace
