' Stand-in for the maker's CFDI forms: the XML viewers
' LORVAVEX.MINETRA.Satelites.Facturak.eFacturasWinForms.ComprobanteXmlForm and xFEC750010 (show a
' comprobante's XML as a tree and as text, with its main data), and the cancellation-motive dialog
' LORVAVEX.MINETRA.Satelites.Dalvatix.eFacturasWinForms.Forms.xFEC830010. Written from this
' project's callers.
Imports System.Xml

Namespace LORVAVEX.MINETRA.Satelites.Facturak.eFacturasWinForms

    ''' <summary>
    ''' Shows the XML of a comprobante. The comprobante is any object with a CFDXML property (the
    ''' Facturak CLS_ComprobanteInfo), or the XML text itself.
    ''' </summary>
    Public Class ComprobanteXmlForm
        Inherits Form

        Private ReadOnly tree As New TreeView With {.Dock = DockStyle.Fill}
        Private ReadOnly xmlText As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .WordWrap = False, .Font = New Font(FontFamily.GenericMonospace, 9)}
        Private ReadOnly summary As New Label With {.Dock = DockStyle.Top, .Height = 54, .Padding = New Padding(6)}

        Public Sub New(comprobante As Object)
            Me.Text = "Comprobante XML"
            ClientSize = New Size(760, 540)
            StartPosition = FormStartPosition.CenterParent
            Dim tabs As New TabControl With {.Dock = DockStyle.Fill}
            Dim treePage As New TabPage("Estructura")
            treePage.Controls.Add(tree)
            Dim textPage As New TabPage("XML")
            textPage.Controls.Add(xmlText)
            tabs.TabPages.Add(treePage)
            tabs.TabPages.Add(textPage)
            Dim closeButton As New Button With {.Text = "Cerrar", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.Cancel}
            Controls.Add(tabs)
            Controls.Add(summary)
            Controls.Add(closeButton)
            CancelButton = closeButton
            ShowXml(GetXml(comprobante))
        End Sub

        Private Shared Function GetXml(comprobante As Object) As String
            If comprobante Is Nothing Then Return ""
            If TypeOf comprobante Is String Then Return DirectCast(comprobante, String)
            Dim p = comprobante.GetType().GetProperty("CFDXML")
            Return If(p Is Nothing, "", Convert.ToString(p.GetValue(comprobante, Nothing)))
        End Function

        Private Sub ShowXml(xml As String)
            xmlText.Text = xml
            If String.IsNullOrWhiteSpace(xml) Then
                summary.Text = "El comprobante no tiene XML."
                Return
            End If
            Dim doc As New XmlDocument()
            Try
                doc.LoadXml(xml)
            Catch ex As XmlException
                summary.Text = "El XML no es válido: " & ex.Message
                Return
            End Try
            Dim sb As New System.Text.StringBuilder()
            Using sw As New IO.StringWriter(sb)
                Using xw As New XmlTextWriter(sw) With {.Formatting = Formatting.Indented}
                    doc.WriteTo(xw)
                End Using
            End Using
            xmlText.Text = sb.ToString()
            tree.Nodes.Add(BuildNode(doc.DocumentElement))
            tree.Nodes(0).Expand()
            Dim root = doc.DocumentElement
            Dim emisor = FindFirst(root, "Emisor"), receptor = FindFirst(root, "Receptor"), timbre = FindFirst(root, "TimbreFiscalDigital")
            summary.Text = String.Format("Emisor: {0}   Receptor: {1}{2}Serie/Folio: {3} {4}   Total: {5}   UUID: {6}",
                                         Attr(emisor, "Rfc"), Attr(receptor, "Rfc"), Environment.NewLine,
                                         Attr(root, "Serie"), Attr(root, "Folio"), Attr(root, "Total"), Attr(timbre, "UUID"))
        End Sub

        Private Shared Function FindFirst(root As XmlElement, localName As String) As XmlElement
            For Each n As XmlNode In root.GetElementsByTagName("*")
                If n.LocalName = localName Then Return DirectCast(n, XmlElement)
            Next
            Return Nothing
        End Function

        ''' <summary>An attribute in either spelling used by CFDI versions (Rfc or rfc).</summary>
        Private Shared Function Attr(el As XmlElement, name As String) As String
            If el Is Nothing Then Return ""
            Dim v = el.GetAttribute(name)
            If v = "" Then v = el.GetAttribute(name.ToLowerInvariant())
            Return v
        End Function

        Private Shared Function BuildNode(el As XmlElement) As TreeNode
            Dim attrs = String.Join(" ", el.Attributes.Cast(Of XmlAttribute).Where(Function(a) Not a.Name.StartsWith("xmlns") AndAlso a.LocalName <> "schemaLocation" AndAlso a.Value.Length < 120).Select(Function(a) a.LocalName & "=""" & a.Value & """"))
            Dim node As New TreeNode(el.LocalName & If(attrs = "", "", "  " & attrs))
            For Each child In el.ChildNodes.OfType(Of XmlElement)()
                node.Nodes.Add(BuildNode(child))
            Next
            Return node
        End Function
    End Class

    ''' <summary>The XML viewer as the report screens name it.</summary>
    Public Class xFEC750010
        Inherits ComprobanteXmlForm
        Public Sub New(comprobante As Object)
            MyBase.New(comprobante)
        End Sub
    End Class

End Namespace

Namespace LORVAVEX.MINETRA.Satelites.Dalvatix.eFacturasWinForms.Forms

    ''' <summary>
    ''' Asks for the SAT cancellation motive and, for motive 01, the UUID of the comprobante that
    ''' replaces the cancelled one. Returns OK with MotivoCancelacion and UUID set.
    ''' </summary>
    Public Class xFEC830010
        Inherits Form

        Public Property MotivoCancelacion As String = ""
        Public Property UUID As String = ""

        ''' <summary>The SAT catalogue of cancellation motives.</summary>
        Private Shared ReadOnly Motivos As String() = {
            "01 - Comprobante emitido con errores con relación",
            "02 - Comprobante emitido con errores sin relación",
            "03 - No se llevó a cabo la operación",
            "04 - Operación nominativa relacionada en una factura global"}

        Private ReadOnly motivoCombo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(12, 30), .Width = 400}
        Private ReadOnly uuidBox As New TextBox With {.Location = New Point(12, 84), .Width = 400, .Enabled = False}

        Public Sub New()
            Text = "Motivo de cancelación"
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False
            MinimizeBox = False
            StartPosition = FormStartPosition.CenterParent
            ClientSize = New Size(424, 160)
            motivoCombo.Items.AddRange(Motivos)
            AddHandler motivoCombo.SelectedIndexChanged, Sub() uuidBox.Enabled = motivoCombo.SelectedIndex = 0
            Dim ok As New Button With {.Text = "Aceptar", .Location = New Point(256, 122)}
            Dim cancel As New Button With {.Text = "Cancelar", .Location = New Point(337, 122), .DialogResult = DialogResult.Cancel}
            AddHandler ok.Click, AddressOf Ok_Click
            Controls.AddRange(New Control() {
                New Label With {.Text = "Motivo:", .Location = New Point(12, 10), .AutoSize = True}, motivoCombo,
                New Label With {.Text = "UUID que sustituye (motivo 01):", .Location = New Point(12, 64), .AutoSize = True}, uuidBox, ok, cancel})
            AcceptButton = ok
            CancelButton = cancel
        End Sub

        Private Sub Ok_Click(sender As Object, e As EventArgs)
            If motivoCombo.SelectedIndex < 0 Then
                MessageBox.Show("Seleccione el motivo de cancelación.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            Dim uuidText = uuidBox.Text.Trim()
            If motivoCombo.SelectedIndex = 0 AndAlso Not System.Text.RegularExpressions.Regex.IsMatch(uuidText, "^[0-9a-fA-F]{8}-[0-9a-fA-F]{4}-[0-9a-fA-F]{4}-[0-9a-fA-F]{4}-[0-9a-fA-F]{12}$") Then
                MessageBox.Show("El motivo 01 requiere el UUID del comprobante que sustituye.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            MotivoCancelacion = motivoCombo.SelectedItem.ToString().Substring(0, 2)
            UUID = If(motivoCombo.SelectedIndex = 0, uuidText.ToUpperInvariant(), "")
            DialogResult = DialogResult.OK
        End Sub
    End Class

End Namespace
