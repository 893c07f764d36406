' Stand-in for Crystal Reports' ReportDocument: no report engine is rebuilt. The document keeps the
' name of the report file it loaded (the file itself is not read) and the parameter values set on it, and ExportToDisk writes a plain
' one-page PDF that names them.
Imports System.IO
Imports System.Text

Namespace CrystalDecisions.Shared
    Public Enum ExportFormatType
        NoFormat = 0
        CrystalReport = 1
        RichText = 2
        WordForWindows = 3
        Excel = 4
        PortableDocFormat = 5
    End Enum
End Namespace

Namespace CrystalDecisions.CrystalReports.Engine
    Public Class ReportDocument
        Implements IDisposable

        Private ReadOnly m_Parameters As New List(Of KeyValuePair(Of String, Object))

        ''' <summary>The report file loaded; Nothing until Load.</summary>
        Public ReadOnly Property FileName As String

        Public Sub Load(filename As String)
            _FileName = filename
        End Sub

        Public Sub SetParameterValue(name As String, value As Object)
            m_Parameters.RemoveAll(Function(p) String.Equals(p.Key, name, StringComparison.OrdinalIgnoreCase))
            m_Parameters.Add(New KeyValuePair(Of String, Object)(name, value))
        End Sub

        Public Sub ExportToDisk(formatType As CrystalDecisions.Shared.ExportFormatType, fileName As String)
            If FileName Is Nothing Then Throw New InvalidOperationException("Load report failed.")
            If formatType <> CrystalDecisions.Shared.ExportFormatType.PortableDocFormat Then Throw New NotSupportedException(String.Format("Formato de exportación no disponible: {0}", formatType))
            Dim lines As New List(Of String) From {"Reporte: " & Me.FileName}
            For Each p In m_Parameters
                lines.Add(String.Format("{0} = {1}", p.Key, p.Value))
            Next
            File.WriteAllBytes(fileName, PlainPdf(lines))
        End Sub

        Public Sub Close()
            _FileName = Nothing
            m_Parameters.Clear()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

        ''' <summary>A one-page PDF showing the lines in Helvetica.</summary>
        Private Shared Function PlainPdf(lines As IEnumerable(Of String)) As Byte()
            Dim text As New StringBuilder("BT /F1 11 Tf 50 800 Td 14 TL")
            For Each line In lines
                text.Append(" (").Append(line.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)")).Append(") '")
            Next
            text.Append(" ET")
            Dim content = text.ToString()
            Dim latin1 = Encoding.GetEncoding(28591)
            Dim objects = {
                "<< /Type /Catalog /Pages 2 0 R >>",
                "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
                "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Contents 4 0 R /Resources << /Font << /F1 5 0 R >> >> >>",
                String.Format("<< /Length {0} >>{1}stream{1}{2}{1}endstream", latin1.GetByteCount(content), vbLf, content),
                "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>"}
            Dim pdf As New StringBuilder("%PDF-1.4" & vbLf)
            Dim offsets As New List(Of Integer)
            For i = 0 To objects.Length - 1
                offsets.Add(latin1.GetByteCount(pdf.ToString()))
                pdf.AppendFormat("{0} 0 obj{1}{2}{1}endobj{1}", i + 1, vbLf, objects(i))
            Next
            Dim xref = latin1.GetByteCount(pdf.ToString())
            pdf.AppendFormat("xref{0}0 {1}{0}0000000000 65535 f {0}", vbLf, objects.Length + 1)
            For Each offset In offsets
                pdf.AppendFormat("{0:D10} 00000 n {1}", offset, vbLf)
            Next
            pdf.AppendFormat("trailer{0}<< /Size {1} /Root 1 0 R >>{0}startxref{0}{2}{0}%%EOF{0}", vbLf, objects.Length + 1, xref)
            Return latin1.GetBytes(pdf.ToString())
        End Function
    End Class
End Namespace
