' Stand-in for the maker's eBook and Facturak screens that the menu opens: the document editor
' LORVAVEX.MINETRA.WinForms.eBook.xEBC110014 (option E, one document of a book) and the Facturak
' screens xFEC230011 (certificates, option F), xFEC260010 (folio control, option G) and xFEC240012
' (series, option H). Each shows its book's header rows from the stand-in database, lets them be
' edited, added and deleted, and saves them with parameterised SQL. Written from CLS_MenuOption.
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer

Namespace LORVAVEX.MINETRA.WinForms.eBook

    ''' <summary>Shows and saves the rows of a book's header table (all of them, or one document).</summary>
    Public Class BookRowsForm
        Inherits Form

        ''' <summary>Columns every header table has; NUM_DOC is the document number.</summary>
        Private Shared ReadOnly SystemColumns As String() = {"NUM_DOC", "CVE_ENC", "USUARIO", "FHA_ALTA"}

        Public Property BookName As String = ""
        ''' <summary>When set, only this document is shown (and created on save if missing).</summary>
        Public Property OnlyDocument As Integer?
        Protected ReadOnly Grid As New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = True, .AllowUserToDeleteRows = True, .BackgroundColor = SystemColors.Window}
        Private ReadOnly status As New Label With {.Dock = DockStyle.Bottom, .Height = 22, .TextAlign = ContentAlignment.MiddleLeft}
        Private table As DataTable
        Private headerTable As String = ""

        Public Sub New()
            ClientSize = New Size(760, 420)
            StartPosition = FormStartPosition.CenterParent
            Dim tools As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 34}
            Dim save As New Button With {.Text = "Guardar", .AutoSize = True}
            Dim reload As New Button With {.Text = "Recargar", .AutoSize = True}
            Dim close As New Button With {.Text = "Cerrar", .AutoSize = True, .DialogResult = DialogResult.Cancel}
            AddHandler save.Click, Sub() SaveRows()
            AddHandler reload.Click, Sub() LoadRows()
            tools.Controls.AddRange(New Control() {save, reload, close})
            Controls.Add(Grid)
            Controls.Add(tools)
            Controls.Add(status)
            CancelButton = close
            AddHandler Grid.DataError, Sub(s, e) status.Text = e.Exception.Message
        End Sub

        Private Shared ReadOnly Property ConnectionString As String
            Get
                Return If([GLOBAL].CONFIG Is Nothing, "", [GLOBAL].CONFIG.CONN_STRING_BOOK)
            End Get
        End Property

        Protected Overrides Sub OnLoad(e As EventArgs)
            MyBase.OnLoad(e)
            If Text = "" Then Text = BookName
            LoadRows()
        End Sub

        Private Sub LoadRows()
            Try
                headerTable = New CLS_MAESTRA().GetHeaderTableName(BookName)
                If headerTable = "" Then Throw New Exception(String.Format("No existe el libro {0}.", BookName))
                Dim sql = String.Format("SELECT * FROM {0}", headerTable)
                Dim parameters As New Dictionary(Of String, Object)
                If OnlyDocument.HasValue Then
                    sql &= " WHERE NUM_DOC = @doc"
                    parameters("@doc") = OnlyDocument.Value
                End If
                table = SqlHelper.ExecuteDatatable(sql & " ORDER BY NUM_DOC", ConnectionString, parameters)
                table.Constraints.Clear()
                For Each c As DataColumn In table.Columns
                    c.ReadOnly = False
                    c.AllowDBNull = True
                Next
                If OnlyDocument.HasValue AndAlso table.Rows.Count = 0 Then table.Rows.Add(table.NewRow())
                table.AcceptChanges()
                Grid.AllowUserToAddRows = Not OnlyDocument.HasValue
                Grid.DataSource = table
                For Each colName In SystemColumns
                    If Grid.Columns.Contains(colName) Then Grid.Columns(colName).ReadOnly = True
                Next
                status.Text = String.Format("{0}: {1} registro(s)", BookName, table.Rows.Count)
            Catch ex As Exception
                status.Text = ex.Message
                MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Sub

        ''' <summary>Writes the edits: UPDATE changed rows, INSERT new ones (next folio of the book), DELETE removed ones.</summary>
        Private Sub SaveRows()
            If table Is Nothing Then Return
            Grid.EndEdit()
            BindingContext(table).EndCurrentEdit()
            Try
                Dim user = If([GLOBAL].gUsuario Is Nothing, "", [GLOBAL].gUsuario.Login)
                Dim count = 0
                For Each row As DataRow In table.Rows
                    Select Case row.RowState
                        Case DataRowState.Deleted
                            SqlHelper.ExecuteNonQuery(String.Format("DELETE FROM {0} WHERE NUM_DOC = @doc", headerTable), ConnectionString,
                                                      New Dictionary(Of String, Object) From {{"@doc", row("NUM_DOC", DataRowVersion.Original)}})
                        Case DataRowState.Modified
                            If IsDBNull(row("NUM_DOC")) Then
                                InsertRow(row, user)
                            Else
                                UpdateRow(row)
                            End If
                        Case DataRowState.Added
                            InsertRow(row, user)
                        Case Else
                            Continue For
                    End Select
                    count += 1
                Next
                status.Text = String.Format("{0} cambio(s) guardado(s).", count)
                LoadRows()
            Catch ex As Exception
                MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Sub

        Private Function DataColumns() As IEnumerable(Of DataColumn)
            Return table.Columns.Cast(Of DataColumn).Where(Function(c) Not SystemColumns.Contains(c.ColumnName.ToUpperInvariant()))
        End Function

        Private Sub UpdateRow(row As DataRow)
            Dim cols = DataColumns().ToList()
            If cols.Count = 0 Then Return
            Dim p As New Dictionary(Of String, Object) From {{"@doc", row("NUM_DOC")}}
            Dim sets = cols.Select(Function(c, i)
                                       p("@p" & i) = row(c)
                                       Return String.Format("{0} = @p{1}", c.ColumnName, i)
                                   End Function).ToList()
            SqlHelper.ExecuteNonQuery(String.Format("UPDATE {0} SET {1} WHERE NUM_DOC = @doc", headerTable, String.Join(", ", sets)), ConnectionString, p)
        End Sub

        Private Sub InsertRow(row As DataRow, user As String)
            Dim book As New Dictionary(Of String, Object) From {{"@book", BookName}}
            Dim doc = If(OnlyDocument.HasValue AndAlso OnlyDocument.Value > 0, OnlyDocument.Value,
                         Convert.ToInt32(SqlHelper.ExecuteScalar("SELECT FOL_ACT FROM dbCONF_BLOQ WHERE DES_BLOQ = @book", ConnectionString, book)))
            Dim names As New List(Of String) From {"NUM_DOC"}
            Dim p As New Dictionary(Of String, Object) From {{"@doc", doc}}
            If table.Columns.Contains("USUARIO") Then names.Add("USUARIO") : p("@usuario") = user
            If table.Columns.Contains("FHA_ALTA") Then names.Add("FHA_ALTA") : p("@fha_alta") = Date.Now
            Dim values = names.Select(Function(n) If(n = "NUM_DOC", "@doc", "@" & n.ToLowerInvariant())).ToList()
            Dim i = 0
            For Each c In DataColumns()
                names.Add(c.ColumnName)
                values.Add("@p" & i)
                p("@p" & i) = row(c)
                i += 1
            Next
            SqlHelper.ExecuteNonQuery(String.Format("INSERT INTO {0} ({1}) VALUES ({2})", headerTable, String.Join(", ", names), String.Join(", ", values)), ConnectionString, p)
            SqlHelper.ExecuteNonQuery("UPDATE dbCONF_BLOQ SET FOL_ACT = FOL_ACT + 1 WHERE DES_BLOQ = @book AND FOL_ACT <= @doc", ConnectionString,
                                      New Dictionary(Of String, Object) From {{"@book", BookName}, {"@doc", doc}})
        End Sub
    End Class

    ''' <summary>Edits one document of a book given by its Id (option E: the company's data).</summary>
    Public Class xEBC110014
        Inherits BookRowsForm

        Public Property BookId As Integer
        Public Property DocumentNumber As Integer
        ''' <summary>True: only DocumentNumber is shown; False: every document of the book.</summary>
        Public Property OnlyOneDocument As Boolean

        Public Sub New()
            Text = "Documento"
        End Sub

        Protected Overrides Sub OnLoad(e As EventArgs)
            Try
                Dim name = SqlHelper.ExecuteScalar("SELECT DES_BLOQ FROM dbCONF_BLOQ WHERE CVE_BLOQ = @id",
                                                   If([GLOBAL].CONFIG Is Nothing, "", [GLOBAL].CONFIG.CONN_STRING_BOOK),
                                                   New Dictionary(Of String, Object) From {{"@id", BookId}})
                BookName = If(name Is Nothing OrElse IsDBNull(name), "", name.ToString())
            Catch ex As Exception
                BookName = ""
            End Try
            If OnlyOneDocument Then OnlyDocument = DocumentNumber
            Text = String.Format("{0} - documento {1}", BookName, DocumentNumber)
            MyBase.OnLoad(e)
        End Sub
    End Class

End Namespace

Namespace LORVAVEX.MINETRA.Satelites.Facturak.eFacturasWinForms

    ''' <summary>The seal certificates (book Certificados).</summary>
    Public Class xFEC230011
        Inherits LORVAVEX.MINETRA.WinForms.eBook.BookRowsForm
        Public Sub New()
            BookName = "Certificados"
            Text = "Certificados de sello digital"
        End Sub
    End Class

    ''' <summary>The folio control (book FoliosControl).</summary>
    Public Class xFEC260010
        Inherits LORVAVEX.MINETRA.WinForms.eBook.BookRowsForm
        Public Sub New()
            BookName = "FoliosControl"
            Text = "Control de folios"
        End Sub
    End Class

    ''' <summary>The series and folios (book Series).</summary>
    Public Class xFEC240012
        Inherits LORVAVEX.MINETRA.WinForms.eBook.BookRowsForm
        Public Sub New()
            BookName = "Series"
            Text = "Series y folios"
        End Sub
    End Class

End Namespace
