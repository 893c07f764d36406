' Reads and updates CFDI master data for cancellation processing, on top of the inherited SAT
' master DAL. Each query first turns logical book names into physical table names through
' CLS_MAESTRA.GetHeaderTableName. It then fills those names and escaped values into resource
' scripts or StringBuilder batches and runs them through SqlHelper. The methods that take a
' SqlConnection form a session pipeline: their batches create, read and drop # temporary tables,
' so they must share one open connection and run after the batches that build those tables. The
' CFDI region uses the inherited ConnectionString and shares HeaderTableName, so Save writes to
' the table the last lookup used.
Imports LORVAVEX.MINETRA.Satelites.AuditaNET.Core.DataLayer.Complementos.Pagos
Imports LORVAVEX.MINETRA.Satelites.AuditaNET.Core.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.CFDITimbres.Core.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer.Complementos.Pagos
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.PROCNASA.BusinessLayer
Imports LORVAVEX.PROCNASA.DataAccess
Namespace DataLayer

''' <summary>
''' Extends the SAT master DAL; the BookName, ConnectionString and FieldName used below come from
''' that base class. Lookups and saves on one instance share HeaderTableName, so a lookup run
''' between a GetCFDIByUUID and its Save changes the table that Save writes to.
''' </summary>
Public Class CLS_gMaestraSAT_DAL
    Inherits AuditaNET.Core.DataLayer.CLS_gMaestraSAT_DAL

    ''' <summary>
    ''' Holds the physical table of the last lookup. GetDTbyMesAñoCalculado2,
    ''' GetRelatedDocumentsFromAUUID and ActualizarAcuseSolicitudCancelacion set it to the BookName
    ''' table, and GetCFDIByUUID sets it to either that table or gMaestra. Save reads it to pick
    ''' both the target table and the column-name set. It starts empty, so a Save before any lookup
    ''' has no table name to update.
    ''' </summary>
    Private HeaderTableName As String = String.Empty
    ''' <summary>
    ''' Connection string given to CLS_MAESTRA only by GetDTbyMesAñoCalculado2 and
    ''' GetComprobantesGuardata; the other methods use the inherited ConnectionString.
    ''' </summary>
    Private m_ConnectionString As String

    ''' <summary>
    ''' Runs the AuditaNet comprobante script against the caller's connection for one month, year
    ''' and origin. Returns True once the script has run, or False when BookName maps to no table.
    ''' The DataTable the script yields is discarded, so only its effects on the database and on the
    ''' connection's session matter to callers.
    ''' </summary>
    Public Function GetDTbyMesAñoCalculado2(ByVal Mes As String, Anio As Integer, ByVal IncludeCancelled As Boolean, Origen As String, ByRef Connection As SqlClient.SqlConnection) As Boolean
        Try
            ' CLS_MAESTRA maps a logical book name to its physical table name; an empty result
            ' means the book has no table, and only the master book is checked for that below.
            Dim bookDAL As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA With {.ConnectionString = m_ConnectionString}
            HeaderTableName = bookDAL.GetHeaderTableName(BookName)
            ' The script has three table placeholders, so the comprobante and cancellation books
            ' are resolved here as well.
            Dim TableComprobante As String = bookDAL.GetHeaderTableName("gComprobanteSATENC")
            Dim TableCancelaciones As String = bookDAL.GetHeaderTableName("eFactCancelacion")
            If Not String.IsNullOrEmpty(HeaderTableName) Then
                Dim scr_ComprobantesAuditaNet_Cancelaciones As String = My.Resources.scr_ComprobantesAuditaNet_Cancelaciones.ToString
                ' Table names are spliced in as raw text, not as parameters, so each placeholder
                ' must appear in the resource script exactly as written here.
                scr_ComprobantesAuditaNet_Cancelaciones = scr_ComprobantesAuditaNet_Cancelaciones.Replace("<GMAESTRA>", HeaderTableName)
                scr_ComprobantesAuditaNet_Cancelaciones = scr_ComprobantesAuditaNet_Cancelaciones.Replace("<CANCELACIONES>", TableCancelaciones)
                scr_ComprobantesAuditaNet_Cancelaciones = scr_ComprobantesAuditaNet_Cancelaciones.Replace("<GCOMPROBANTE>", TableComprobante)
                ' The cancelled filter is appended to the very end of the script, so the script
                ' must end inside a WHERE clause for the AND to attach to, with Maestra as the
                ' master table's alias; the inherited FieldName supplies the cancelled column.
                If IncludeCancelled = False Then
                    scr_ComprobantesAuditaNet_Cancelaciones &= String.Format(" AND (ISNULL(Maestra.{0},0)=0) ;", FieldName.Cancelado)
                End If
                ' The year goes in as bare digits with no quotes; every occurrence of @ANIO in the
                ' script is replaced.
                scr_ComprobantesAuditaNet_Cancelaciones = scr_ComprobantesAuditaNet_Cancelaciones.Replace("@ANIO", Anio)
                ' Month and origin go in as quoted literals with single quotes doubled, and
                ' Nothing becomes an empty literal: Mes "03" becomes '03', and a value a'b becomes
                ' 'a''b'.
                scr_ComprobantesAuditaNet_Cancelaciones = scr_ComprobantesAuditaNet_Cancelaciones.Replace("@MES", String.Format("'{0}'", If(Mes, String.Empty).Replace("'", "''")))
                scr_ComprobantesAuditaNet_Cancelaciones = scr_ComprobantesAuditaNet_Cancelaciones.Replace("@ORIGEN", String.Format("'{0}'", If(Origen, String.Empty).Replace("'", "''")))
                ' The result table is not kept; only the batch's effects on the connection count.
                SqlHelper.ExecuteDatatable(scr_ComprobantesAuditaNet_Cancelaciones, Connection, 1800)
                Return True
            End If
        Catch ex As Exception
            ' Rewrapping keeps the message but drops the original exception type and stack trace.
            Throw New Exception(ex.Message)
        End Try
        ' Reached only when the master book maps to no table.
        Return False
    End Function


    ''' <summary>
    ''' Guardata counterpart of GetDTbyMesAñoCalculado2, with the same placeholder and parameter
    ''' filling. It uses the fixed books gMaestra, gComprobanteEnc and eFactCancelacion, its own
    ''' resource script, and a literal Cancelado column for the filter. Returns False when gMaestra
    ''' maps to no table.
    ''' </summary>
    Public Function GetComprobantesGuardata(ByVal Mes As String, Anio As Integer, ByVal IncludeCancelled As Boolean, Origen As String, ByRef Connection As SqlClient.SqlConnection) As Boolean
        Try
            Dim bookDAL As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA With {.ConnectionString = m_ConnectionString}
            Dim TableMaestra As String = bookDAL.GetHeaderTableName("gMaestra")
            Dim TableComprobante As String = bookDAL.GetHeaderTableName("gComprobanteEnc")
            Dim TableCancelaciones As String = bookDAL.GetHeaderTableName("eFactCancelacion")
            If Not String.IsNullOrEmpty(TableMaestra) Then
                ' Holds the Guardata script; the variable keeps the name used in the AuditaNet
                ' method.
                Dim scr_ComprobantesAuditaNet_Cancelaciones As String = My.Resources.scr_ComprobantesGuardata_Cancelaciones.ToString
                scr_ComprobantesAuditaNet_Cancelaciones = scr_ComprobantesAuditaNet_Cancelaciones.Replace("<GMAESTRA>", TableMaestra)
                scr_ComprobantesAuditaNet_Cancelaciones = scr_ComprobantesAuditaNet_Cancelaciones.Replace("<CANCELACIONES>", TableCancelaciones)
                scr_ComprobantesAuditaNet_Cancelaciones = scr_ComprobantesAuditaNet_Cancelaciones.Replace("<GCOMPROBANTE>", TableComprobante)
                If IncludeCancelled = False Then
                    scr_ComprobantesAuditaNet_Cancelaciones &= String.Format(" AND (ISNULL(Maestra.{0},0)=0) ;", "Cancelado")
                End If
                scr_ComprobantesAuditaNet_Cancelaciones = scr_ComprobantesAuditaNet_Cancelaciones.Replace("@ANIO", Anio)
                scr_ComprobantesAuditaNet_Cancelaciones = scr_ComprobantesAuditaNet_Cancelaciones.Replace("@MES", String.Format("'{0}'", If(Mes, String.Empty).Replace("'", "''")))
                scr_ComprobantesAuditaNet_Cancelaciones = scr_ComprobantesAuditaNet_Cancelaciones.Replace("@ORIGEN", String.Format("'{0}'", If(Origen, String.Empty).Replace("'", "''")))
                SqlHelper.ExecuteDatatable(scr_ComprobantesAuditaNet_Cancelaciones, Connection, 1800)
                Return True
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Loads payment complements from the AuditaNet payment books. The master table follows the
    ''' payment book: when BookName2 of a new CLS_ComplementosPagosSATDAL is
    ''' ComplementosPagosPagoSAT, the gMaestraSAT book is used, otherwise gMaestra. The payment and
    ''' related-document tables come from that DAL's BookName2 and BookName3.
    ''' </summary>
    Public Function GetPagosAuditaNet(ByRef Connection As SqlClient.SqlConnection) As DataTable
        Try
            Dim dal As New CLS_ComplementosPagosSATDAL
            Dim bookDAL As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA
            Dim TableMaestra As String = String.Empty
            If dal.BookName2 = "ComplementosPagosPagoSAT" Then
                ' The format call yields the book name gMaestraSAT.
                TableMaestra = bookDAL.GetHeaderTableName(String.Format("{0}SAT", "gMaestra"))
            Else
                TableMaestra = bookDAL.GetHeaderTableName("gMaestra")
            End If
            ' Unlike the comprobante methods, no table name is checked for empty before the script
            ' runs.
            Dim TablePagos As String = bookDAL.GetHeaderTableName(dal.BookName2)
            Dim TableDocsRels As String = bookDAL.GetHeaderTableName(dal.BookName3)
            ' The three names fill the <GMAESTRA>, <PAGOS> and <DOCUMENTOSREL> placeholders of the
            ' resource script; no month, year or origin is passed in.
            Dim cad_sql As String = My.Resources.scr_PagosAuditaNet_Cancelaciones.Replace("<GMAESTRA>", TableMaestra).Replace("<PAGOS>", TablePagos).Replace("<DOCUMENTOSREL>", TableDocsRels)
            Return SqlHelper.ExecuteDatatable(cad_sql, Connection, 900)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Guardata counterpart of GetPagosAuditaNet, using the fixed books gMaestra,
    ''' ComplementosPagosPago and ComplementosPagosDoctoRelacionado. This method applies no period
    ''' filter of its own.
    ''' </summary>
    Public Function GetPagosGuardata(ByRef Connection As SqlClient.SqlConnection) As DataTable
        Try
            Dim bookDAL As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA
            Dim TableMaestra As String = bookDAL.GetHeaderTableName("gMaestra")
            Dim TablePagos As String = bookDAL.GetHeaderTableName("ComplementosPagosPago")
            Dim TableDocsRels As String = bookDAL.GetHeaderTableName("ComplementosPagosDoctoRelacionado")
            Dim cad_sql As String = My.Resources.scr_PagosGuardata_Cancelaciones
            cad_sql = cad_sql.Replace("<GMAESTRA>", TableMaestra).Replace("<PAGOS>", TablePagos).Replace("<DOCUMENTOSREL>", TableDocsRels)
            Return SqlHelper.ExecuteDatatable(cad_sql, Connection, 900)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Loads credit notes for one year and month from the BookName master and from the comprobante
    ''' book of a new CLS_gComprobanteSAT_DAL.
    ''' </summary>
    Public Function GetNotasCreditoAuditaNet(Anio As Integer, Mes As Integer, ByRef Connection As SqlClient.SqlConnection) As DataTable
        Try
            Dim bookDAL As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA
            Dim TableMaestra As String = bookDAL.GetHeaderTableName(BookName)
            Dim tableComprobante As String = bookDAL.GetHeaderTableName(New AuditaNET.Core.DataLayer.CLS_gComprobanteSAT_DAL().BookName)
            Dim cad_sql As String = My.Resources.scr_NotasCreditoAuditaNet_Cancelaciones
            cad_sql = cad_sql.Replace("<GMAESTRA>", TableMaestra).Replace("<GCOMPROBANTE>", tableComprobante)
            ' Both values go in as bare numbers by text replacement, so Mes 3 appears in the
            ' script as 3, with no padding and no quotes.
            cad_sql = cad_sql.Replace("@ANIO", Anio).Replace("@MES", Mes)
            Return SqlHelper.ExecuteDatatable(cad_sql, Connection, 900)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Guardata credit notes: instead of a year and a month, the script receives the first day of
    ''' that month as a quoted literal.
    ''' </summary>
    Public Function GetNotasCreditoGuardata(Anio As Integer, Mes As Integer, ByRef Connection As SqlClient.SqlConnection) As DataTable
        Try
            Dim bookDAL As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA
            Dim TableMaestra As String = bookDAL.GetHeaderTableName("gMaestra")
            Dim tableComprobante = bookDAL.GetHeaderTableName("gComprobanteENC")
            ' A Mes outside 1 to 12, or a year outside 1 to 9999, makes New Date throw, and the
            ' error surfaces as the wrapped Exception.
            Dim DateInitial As Date = New Date(Anio, Mes, 1)
            Dim cad_sql As String = My.Resources.scr_NotasCreditoGuardata_Cancelaciones
            cad_sql = cad_sql.Replace("<GMAESTRA>", TableMaestra).Replace("<GCOMPROBANTE>", tableComprobante)
            ' The yyyy-MM-dd pattern turns Mes 7 into '<year>-07-01'; that literal replaces every
            ' @DATEINITIAL in the script.
            cad_sql = cad_sql.Replace("@DATEINITIAL", String.Format("'{0}'", DateInitial.ToString("yyyy-MM-dd")))
            Return SqlHelper.ExecuteDatatable(cad_sql, Connection, 900)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Reads the payment rows that an earlier batch on the same connection left in
    ''' #TEMP_PAGOSTODOS, and drops #TEMPUUIDSPAGOS in the same batch; #TEMP_PAGOSTODOS itself stays
    ''' until the session ends. Local # tables live only in the session that created them, hence the
    ''' shared Connection. No return type is declared, so the DataTable comes back typed as Object.
    ''' </summary>
    Public Function GetPagosCancelaciones(ByRef Connection As SqlClient.SqlConnection)
        Try
            Dim cad_sql As String = "SELECT * FROM #TEMP_PAGOSTODOS; DROP TABLE #TEMPUUIDSPAGOS;"
            Return SqlHelper.ExecuteDatatable(cad_sql, Connection, 900)
        Catch ex As Exception
            Throw New Exception(String.Format("GetPagosCancelaciones: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Reads #TEMP_NOTASTODOS and drops the three helper tables of the credit-note batch. DROP
    ''' TABLE fails on a missing table, so #UUIDSTEMP, #TEMPUUIDS and #RELACIONADOS must all still
    ''' exist on this session, or the call throws. The result is typed as Object because no return
    ''' type is declared.
    ''' </summary>
    Public Function GetNotasCreditoCancelaciones(ByRef Connection As SqlClient.SqlConnection)
        Try
            Dim cad_sql As New System.Text.StringBuilder
            cad_sql.AppendLine("SELECT * FROM #TEMP_NOTASTODOS;")
            cad_sql.AppendLine("DROP TABLE #UUIDSTEMP;")
            cad_sql.AppendLine("DROP TABLE #TEMPUUIDS;")
            cad_sql.AppendLine("DROP TABLE #RELACIONADOS;")
            Return SqlHelper.ExecuteDatatable(cad_sql.ToString, Connection, 900)
        Catch ex As Exception
            Throw New Exception(String.Format("GetPagosCancelaciones: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Builds one T-SQL batch that splits each credit note's amount across the invoices it relates
    ''' to, counting only related invoices listed in #TEMP_MAESTRA. The batch collects credit-note
    ''' and related-invoice pairs, weights each pair by the invoice total over the sum of that
    ''' credit note's related totals, and returns one row per pair. FieldsMaestra and
    ''' FieldsComprobante supply every column name, so they must match the chosen tables.
    ''' </summary>
    Public Function GetNCDtByUUIDsCalculadoPaper(Anio As Integer, Mes As Integer, FieldsMaestra As CLS_gMaestraInfo.FieldNames, FieldsComprobante As CLS_gComprobanteInfo.FieldNames, ByRef Connection As SqlClient.SqlConnection) As DataTable
        Try
            Dim bookDAL As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA
            Dim TableMaestra As String = String.Empty
            Dim TableNC As String = String.Empty
            ' The inherited BookName picks the SAT master and comprobante books or the plain ones.
            If BookName = "gMaestraSAT" Then
                TableMaestra = bookDAL.GetHeaderTableName(String.Format("{0}SAT", "gMaestra"))
                TableNC = bookDAL.GetHeaderTableName("gComprobanteSATENC")
            Else
                TableMaestra = bookDAL.GetHeaderTableName("gMaestra")
                TableNC = bookDAL.GetHeaderTableName("gComprobanteENC")
            End If
            Dim cad_sql As New System.Text.StringBuilder
            ' #TEMP_MAESTRA must already exist on this connection with a UUID column; its UUIDs
            ' form the set of invoices whose credit notes are looked for.
            cad_sql.AppendLine(String.Format("SELECT UUID AS {0} INTO #TEMPUUIDS FROM #TEMP_MAESTRA;", FieldsMaestra.uuid))
            ' #UUIDSTEMP holds one row per pair, with the credit note in UUIDFACT and the related
            ' invoice in UUIDREL; the three numeric columns are filled by the UPDATEs further
            ' down.
            cad_sql.AppendLine(String.Format("CREATE TABLE #UUIDSTEMP (UUIDFACT NVARCHAR(MAX), UUIDREL NVARCHAR(MAX), TOTAL FLOAT, TOTALREL FLOAT, PROPORCIONAL FLOAT) "))
            cad_sql.AppendLine(String.Format("DECLARE @DATEINITIAL AS DATETIME"))
            cad_sql.AppendLine(String.Format("DECLARE @V_UUIDREL AS NVARCHAR(MAX)"))
            cad_sql.AppendLine(String.Format("DECLARE @V_UUID AS NVARCHAR(MAX)"))
            ' @DATEINITIAL is the first day of Anio/Mes built as yyyymmdd text, which SQL Server
            ' reads the same way whatever the session's date format.
            cad_sql.AppendLine(String.Format("SET @DATEINITIAL=CAST('{0:0000}{1:00}01' AS DATETIME)", Anio, Mes))
            ' Takes credit notes with exactly one related UUID: NUM_DOC above 0, stamped on or
            ' after the first of the month, relation type '01' or '03', and a related value of
            ' exactly 36 characters. A non-empty related value shorter than 36 characters is
            ' picked up by neither this query nor the cursor.
            cad_sql.AppendLine(String.Format("SELECT {0}, {1} INTO #RELACIONADOS FROM {2} WHERE NUM_DOC>0 AND {3} >=@DATEINITIAL AND ISNULL({1},'')<>'' AND ({4} = '01' OR {4} = '03') AND LEN(ISNULL({1},''))=36", FieldsComprobante.UUID, FieldsComprobante.CfdiRelacionadoUUID, TableNC, FieldsComprobante.FechaTimbrado, FieldsComprobante.CfdiRelacionadoTipoRelacion))
            ' A related value longer than 36 characters is a comma list. The cursor passes each
            ' one to dbo.Splitfn with a comma and inserts every returned Item with the credit
            ' note's UUID, so a value "A,B" yields two rows. COLLATE DATABASE_DEFAULT aligns the
            ' split text with database collation for the later joins.
            cad_sql.AppendLine(String.Format("DECLARE #UUIDSRELATIONS CURSOR LOCAL FOR SELECT {0}, {1} FROM {2} WHERE NUM_DOC>0 AND {3} >=@DATEINITIAL AND ISNULL({1},'')<>'' AND ({4} = '01' OR {4} = '03') AND LEN(ISNULL({1},''))>36", FieldsComprobante.UUID, FieldsComprobante.CfdiRelacionadoUUID, TableNC, FieldsComprobante.FechaTimbrado, FieldsComprobante.CfdiRelacionadoTipoRelacion))
            cad_sql.AppendLine(String.Format("OPEN #UUIDSRELATIONS FETCH NEXT FROM #UUIDSRELATIONS INTO @V_UUID, @V_UUIDREL"))
            cad_sql.AppendLine(String.Format("WHILE @@FETCH_STATUS = 0 BEGIN"))
            cad_sql.AppendLine(String.Format("    INSERT INTO #RELACIONADOS SELECT @V_UUID, i.Item COLLATE DATABASE_DEFAULT FROM dbo.Splitfn(@V_UUIDREL, ',') as i"))
            cad_sql.AppendLine(String.Format("    FETCH NEXT FROM #UUIDSRELATIONS INTO @V_UUID, @V_UUIDREL"))
            cad_sql.AppendLine(String.Format("END"))
            cad_sql.AppendLine(String.Format("CLOSE #UUIDSRELATIONS"))
            cad_sql.AppendLine(String.Format("DEALLOCATE #UUIDSRELATIONS"))
            ' Keeps only pairs whose related UUID is one of the #TEMPUUIDS invoices; a credit note
            ' citing several of them gets one row per invoice.
            cad_sql.AppendLine(String.Format("INSERT INTO #UUIDSTEMP (UUIDFACT, UUIDREL)"))
            cad_sql.AppendLine(String.Format("SELECT #RELACIONADOS.{0} , #TEMPUUIDS.{0} ", FieldsComprobante.UUID))
            cad_sql.AppendLine(String.Format("FROM #RELACIONADOS INNER JOIN #TEMPUUIDS "))
            cad_sql.AppendLine(String.Format("ON #RELACIONADOS.{0} = #TEMPUUIDS.{1}", FieldsComprobante.CfdiRelacionadoUUID, FieldsComprobante.UUID))
            cad_sql.AppendLine(String.Format("--UPDATE #UUIDSTEMP SET #UUIDSTEMP.TOTAL = M.{2} FROM ({0} M INNER JOIN #UUIDSTEMP T ON M.{1}=T.UUIDFACT);", TableMaestra, FieldsMaestra.uuid, FieldsMaestra.Total))
            ' TOTALREL gets the master Total of each related invoice; an invoice missing from the
            ' master leaves it NULL.
            cad_sql.AppendLine(String.Format("UPDATE #UUIDSTEMP SET #UUIDSTEMP.TOTALREL = M.{2} FROM ({0} M INNER JOIN #UUIDSTEMP T ON M.{1}=T.UUIDREL COLLATE DATABASE_DEFAULT );", TableMaestra, FieldsMaestra.uuid, FieldsMaestra.Total))
            ' TOTAL becomes the sum of TOTALREL over all pairs of the same credit note, and SUM
            ' skips NULLs. A credit note related to invoices of 300 and 100 gets TOTAL 400 on both
            ' of its rows.
            cad_sql.AppendLine(String.Format("UPDATE #UUIDSTEMP SET #UUIDSTEMP.TOTAL = TT.TTT FROM (SELECT T.UUIDFACT, SUM(TOTALREL) AS TTT FROM #UUIDSTEMP T GROUP BY T.UUIDFACT) AS TT WHERE #UUIDSTEMP.UUIDFACT = TT.UUIDFACT COLLATE DATABASE_DEFAULT ;"))
            ' PROPORCIONAL is each invoice's percentage of TOTAL, so 75 and 25 in that example. A
            ' zero or NULL TOTAL gives 0 instead of a division error, while a NULL TOTALREL under
            ' a non-zero TOTAL leaves the share NULL.
            cad_sql.AppendLine(String.Format("UPDATE #UUIDSTEMP SET #UUIDSTEMP.PROPORCIONAL = CASE WHEN ISNULL(#UUIDSTEMP.TOTAL,0)=0 THEN 0 ELSE (100 * #UUIDSTEMP.TOTALREL) / #UUIDSTEMP.TOTAL END; "))
            cad_sql.AppendLine(String.Format("SELECT "))
            cad_sql.AppendLine(String.Format("    MAESTRA.{0} AS [FechaPagoNC],", FieldsMaestra.FechaFacturacion))
            cad_sql.AppendLine(String.Format("    MAESTRA.{0} AS [UUIDNC],", FieldsMaestra.uuid))
            cad_sql.AppendLine(String.Format("    ISNULL(MAESTRA.{0},'') AS [SerieNC],", FieldsMaestra.Serie))
            cad_sql.AppendLine(String.Format("    ISNULL(MAESTRA.{0},'') AS [FolioNC],", FieldsMaestra.Folio))
            cad_sql.AppendLine(String.Format("    CAST(ISNULL(MAESTRA.{0},0) AS FLOAT) AS [ImporteNC],", FieldsMaestra.Total))
            ' The credit note's amount times its share, rounded to two decimals, with a NULL share
            ' counting as 0. A credit note of 50.00 gives 37.50 and 12.50 for shares of 75 and 25.
            ' Rounding can make the parts miss the whole: 1.00 split in thirds gives 0.33 three
            ' times. ImporteNC repeats the full amount on every row of a credit note.
            cad_sql.AppendLine(String.Format("    CAST(CAST(ISNULL(MAESTRA.{0},0) AS DECIMAL(19,2)) * (ISNULL(TEMP.PROPORCIONAL,0)/100) AS DECIMAL(19,2)) AS [ImporteNCPagado],", FieldsMaestra.Total))
            cad_sql.AppendLine(String.Format("    Temp.UUIDRel AS [UUIDDoctoRelNC],"))
            cad_sql.AppendLine(String.Format("    CAST(ISNULL(MAESTRA.{0},0) AS INT) AS [CanceladoNC],", FieldsMaestra.Cancelado))
            cad_sql.AppendLine(String.Format("    ISNULL(MAESTRA.{0},'') AS [MonedaNC],", FieldsMaestra.Moneda))
            ' A missing currency becomes '' and a missing exchange rate becomes 1, so these
            ' columns never return NULL.
            cad_sql.AppendLine(String.Format("    ISNULL(MAESTRA.{0},1) AS [TipoCambioNC]", FieldsMaestra.TipoDeCambio))
            ' The rows are stored in #TEMP_NOTASTODOS, which GetNotasCreditoCancelaciones reads on
            ' the same connection, and they are also returned by the SELECT that follows.
            cad_sql.AppendLine(String.Format("INTO #TEMP_NOTASTODOS "))
            cad_sql.AppendLine(String.Format("FROM {0} MAESTRA INNER JOIN #UUIDSTEMP TEMP ON MAESTRA.{1} = TEMP.UUIDFACT COLLATE DATABASE_DEFAULT ", TableMaestra, FieldsMaestra.uuid))
            cad_sql.AppendLine(String.Format("ORDER BY [FechaPagoNC] ASC ;"))
            cad_sql.AppendLine(String.Format("SELECT * FROM #TEMP_NOTASTODOS ;"))
            ' Only #UUIDSTEMP and #TEMPUUIDS are dropped here; #RELACIONADOS and #TEMP_NOTASTODOS
            ' stay on the session.
            cad_sql.AppendLine(String.Format("DROP TABLE #UUIDSTEMP ;"))
            cad_sql.AppendLine(String.Format("DROP TABLE #TEMPUUIDS ;"))
            ' The full batch text goes to CLS_FileAccess.WriteTextFile under the name
            ' NotasDeCreditoTemp.txt before it runs, so the file holds the last batch built even
            ' if execution then fails.
            CLS_FileAccess.WriteTextFile("NotasDeCreditoTemp.txt", cad_sql.ToString)
            Return SqlHelper.ExecuteDatatable(cad_sql.ToString, Connection, 1800)
        Catch ex As Exception
            Throw New Exception(String.Format("GetNCDtByUUIDsCalculadoPaper: {0}", ex.Message))
        End Try
    End Function


#Region "[CFDIS]"

    ''' <summary>
    ''' Returns every column of the rows in the given table whose FieldName column equals UUID.
    ''' BookName and FieldName here are a physical table name and a column name; they shadow the
    ''' inherited members and are spliced in as raw text. Only the UUID value is quoted, with quotes
    ''' doubled and Nothing treated as empty. Runs on the inherited ConnectionString, not on a
    ''' caller's connection.
    ''' </summary>
    Public Function GetDataCFDI(UUID As String, FieldName As String, BookName As String) As DataTable
        Try
            Dim sql As New System.Text.StringBuilder
            sql.AppendLine(String.Format("SELECT GM.* "))
            sql.AppendLine(String.Format("FROM {0} GM ", BookName))
            sql.AppendLine(String.Format("WHERE GM.{0} = '{1}' ", FieldName, If(UUID, String.Empty).Replace("'", "''")))
            Return LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(sql.ToString, ConnectionString)
        Catch ex As Exception
            Throw New Exception(String.Format("GetDataCFDI: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Loads one CFDI by UUID into a CLS_gMaestraInfo. It first searches the BookName table on
    ''' UUIDSAT with the SAT column names. If nothing matches, it retries the gMaestra table on UUID
    ''' with the plain column names, and HeaderTableName keeps whichever table answered. Throws when
    ''' neither table has the UUID; returns Nothing only when BookName maps to no table.
    ''' </summary>
    Public Function GetCFDIByUUID(UUID As String) As CLS_gMaestraInfo
        Try
            Dim bookDAL As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA With {.ConnectionString = ConnectionString}
            HeaderTableName = bookDAL.GetHeaderTableName(BookName)
            Dim FieldNames As CLS_gMaestraInfo.FieldNames = New CLS_gMaestraSATFieldNames
            If Not String.IsNullOrEmpty(HeaderTableName) Then
                Dim CFDIFacturaTable = GetDataCFDI(UUID, "UUIDSAT", HeaderTableName)
                Dim CFDIInfo As New CLS_gMaestraInfo
                If CFDIFacturaTable Is Nothing OrElse CFDIFacturaTable.Rows.Count <= 0 Then
                    HeaderTableName = bookDAL.GetHeaderTableName("gMaestra")
                    If String.IsNullOrEmpty(HeaderTableName) Then
                        Throw New Exception(String.Format("No se encontró el CFDI con el folio fiscal: {0}", UUID))
                    End If
                    CFDIFacturaTable = GetDataCFDI(UUID, "UUID", HeaderTableName)
                    If CFDIFacturaTable Is Nothing OrElse CFDIFacturaTable.Rows.Count <= 0 Then
                        Throw New Exception(String.Format("No se encontró el CFDI con el folio fiscal: {0}", UUID))
                    Else
                        FieldNames = New CLS_gMaestraInfo.FieldNames
                    End If
                End If

                ' If several rows match, each one overwrites the required fields, so the last row
                ' wins. An optional field keeps an earlier row's value when a later row has it
                ' blank.
                For Each rsFactura As DataRow In CFDIFacturaTable.Rows

                    ' Required fields are converted without checks: a NULL ID, year, date or
                    ' amount makes Convert throw, while Convert.ToString turns a NULL text column
                    ' into an empty string.
                    CFDIInfo.ID = Convert.ToInt32(rsFactura(FieldNames.ID))
                    ' Optional fields are set only when the cell is neither NULL nor blank text,
                    ' so unset ones keep the CLS_gMaestraInfo defaults; ValidField performs the
                    ' same test.
                    If rsFactura(FieldNames.IdPDF) IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura(FieldNames.IdPDF)) Then CFDIInfo.IdPDF = Convert.ToInt32(rsFactura(FieldNames.IdPDF))
                    CFDIInfo.Año = Convert.ToInt32(rsFactura(FieldNames.Año))
                    CFDIInfo.Mes = Convert.ToString(rsFactura(FieldNames.Mes))
                    If rsFactura(FieldNames.Cancelado) IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura(FieldNames.Cancelado)) Then CFDIInfo.Cancelado = Convert.ToBoolean(rsFactura(FieldNames.Cancelado))
                    CFDIInfo.FechaTimbrado = Convert.ToDateTime(rsFactura(FieldNames.FechaTimbrado))
                    CFDIInfo.FechaFacturacion = Convert.ToDateTime(rsFactura(FieldNames.FechaFacturacion))
                    CFDIInfo.Origen = Convert.ToString(rsFactura(FieldNames.Origen))
                    CFDIInfo.uuid = Convert.ToString(rsFactura(FieldNames.uuid))
                    CFDIInfo.Serie = Convert.ToString(rsFactura(FieldNames.Serie))
                    CFDIInfo.Folio = Convert.ToString(rsFactura(FieldNames.Folio))
                    CFDIInfo.RFCEmisor = Convert.ToString(rsFactura(FieldNames.RFCEmisor))
                    CFDIInfo.RFCReceptor = Convert.ToString(rsFactura(FieldNames.RFCReceptor))
                    CFDIInfo.RazonSocialEmisor = Convert.ToString(rsFactura(FieldNames.RazonSocialEmisor))
                    CFDIInfo.RazonSocialReceptor = Convert.ToString(rsFactura(FieldNames.RazonSocialReceptor))
                    CFDIInfo.Subtotal = Convert.ToDouble(rsFactura(FieldNames.Subtotal))
                    CFDIInfo.Iva = Convert.ToDouble(rsFactura(FieldNames.Iva))
                    CFDIInfo.Total = Convert.ToDouble(rsFactura(FieldNames.Total))
                    CFDIInfo.TipoComprobante = Convert.ToString(rsFactura(FieldNames.TipoComprobante))
                    CFDIInfo.Moneda = Convert.ToString(rsFactura(FieldNames.Moneda))
                    CFDIInfo.TipoDeCambio = Convert.ToDouble(rsFactura(FieldNames.TipoDeCambio))
                    If rsFactura(FieldNames.Informacion) IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura(FieldNames.Informacion)) Then CFDIInfo.Informacion = Convert.ToString(rsFactura(FieldNames.Informacion))
                    If rsFactura(FieldNames.IsValid) IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura(FieldNames.IsValid)) Then CFDIInfo.IsValid = Convert.ToBoolean(rsFactura(FieldNames.IsValid))
                    If rsFactura(FieldNames.ClaveNomina) IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura(FieldNames.ClaveNomina)) Then CFDIInfo.ClaveNomina = Convert.ToString(rsFactura(FieldNames.ClaveNomina))
                    If rsFactura(FieldNames.TipoNomina) IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura(FieldNames.TipoNomina)) Then CFDIInfo.TipoNomina = Convert.ToString(rsFactura(FieldNames.TipoNomina))
                    If rsFactura(FieldNames.PeriodicidadPago) IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura(FieldNames.PeriodicidadPago)) Then CFDIInfo.PeriodicidadPago = Convert.ToString(rsFactura(FieldNames.PeriodicidadPago))
                    If rsFactura(FieldNames.FechaPago) IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura(FieldNames.FechaPago)) Then CFDIInfo.FechaPago = Convert.ToDateTime(rsFactura(FieldNames.FechaPago))
                    If rsFactura(FieldNames.PolizaGenerada) IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura(FieldNames.PolizaGenerada)) Then CFDIInfo.PolizaGenerada = Convert.ToBoolean(rsFactura(FieldNames.PolizaGenerada))
                    If rsFactura(FieldNames.FechaGeneracionPoliza) IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura(FieldNames.FechaGeneracionPoliza)) Then CFDIInfo.FechaGeneracionPoliza = Convert.ToDateTime(rsFactura(FieldNames.FechaGeneracionPoliza))
                    If rsFactura(FieldNames.CanceladoContabilizado) IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura(FieldNames.CanceladoContabilizado)) Then CFDIInfo.CanceladoContabilizado = Convert.ToBoolean(rsFactura(FieldNames.CanceladoContabilizado))
                    If rsFactura(FieldNames.AcuseCancelado) IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura(FieldNames.AcuseCancelado)) Then CFDIInfo.AcuseCancelado = Convert.ToString(rsFactura(FieldNames.AcuseCancelado))
                    If rsFactura(FieldNames.Descuento) IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura(FieldNames.Descuento)) Then CFDIInfo.Descuento = Convert.ToDouble(rsFactura(FieldNames.Descuento))
                    If rsFactura(FieldNames.ISHPorcentaje) IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura(FieldNames.ISHPorcentaje)) Then CFDIInfo.ISHPorcentaje = Convert.ToDouble(rsFactura(FieldNames.ISHPorcentaje))
                    If rsFactura(FieldNames.ISHImporte) IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura(FieldNames.ISHImporte)) Then CFDIInfo.ISHImporte = Convert.ToDouble(rsFactura(FieldNames.ISHImporte))
                    ' The version column fills both VersionCFDI and Version.
                    If rsFactura(FieldNames.VersionCFDI) IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura(FieldNames.VersionCFDI)) Then
                        CFDIInfo.VersionCFDI = Convert.ToString(rsFactura(FieldNames.VersionCFDI))
                        CFDIInfo.Version = Convert.ToString(rsFactura(FieldNames.VersionCFDI))
                    End If
                    If rsFactura(FieldNames.FormaDePago) IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura(FieldNames.FormaDePago)) Then CFDIInfo.FormaDePago = Convert.ToString(rsFactura(FieldNames.FormaDePago))
                    If rsFactura(FieldNames.MetodoDePago) IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura(FieldNames.MetodoDePago)) Then CFDIInfo.MetodoDePago = Convert.ToString(rsFactura(FieldNames.MetodoDePago))
                    If rsFactura(FieldNames.EstatusSAT) IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura(FieldNames.EstatusSAT)) Then CFDIInfo.EstatusSAT = Convert.ToString(rsFactura(FieldNames.EstatusSAT))
                    If rsFactura(FieldNames.FechaIniSAT) IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura(FieldNames.FechaIniSAT)) Then CFDIInfo.FechaIniSAT = Convert.ToDouble(rsFactura(FieldNames.FechaIniSAT))
                    ' FechaUltSAT here and FechaCancelacion two lines down both read the
                    ' cancellation-date column, one as text and one as a date.
                    If rsFactura(FieldNames.FechaCancelacion) IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura(FieldNames.FechaCancelacion)) Then CFDIInfo.FechaUltSAT = Convert.ToString(rsFactura(FieldNames.FechaCancelacion))
                    If rsFactura(FieldNames.MontoPago) IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura(FieldNames.MontoPago)) Then CFDIInfo.MontoPago = Convert.ToDecimal(rsFactura(FieldNames.MontoPago))
                    If rsFactura(FieldNames.FechaCancelacion) IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura(FieldNames.FechaCancelacion)) Then CFDIInfo.FechaCancelacion = Convert.ToDateTime(rsFactura(FieldNames.FechaCancelacion))
                    If rsFactura(FieldNames.FechaCambioEstatus) IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura(FieldNames.FechaCambioEstatus)) Then CFDIInfo.FechaCambioEstatus = Convert.ToDateTime(rsFactura(FieldNames.FechaCambioEstatus))
                    If rsFactura(FieldNames.LugarExpedicion) IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura(FieldNames.LugarExpedicion)) Then CFDIInfo.LugarExpedicion = Convert.ToString(rsFactura(FieldNames.LugarExpedicion))
                    If rsFactura(FieldNames.Observaciones1) IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura(FieldNames.Observaciones1)) Then CFDIInfo.Observaciones1 = Convert.ToString(rsFactura(FieldNames.Observaciones1))
                    If rsFactura(FieldNames.Observaciones2) IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura(FieldNames.Observaciones2)) Then CFDIInfo.Observaciones2 = Convert.ToString(rsFactura(FieldNames.Observaciones2))
                    If rsFactura(FieldNames.Observaciones3) IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura(FieldNames.Observaciones3)) Then CFDIInfo.Observaciones3 = Convert.ToString(rsFactura(FieldNames.Observaciones3))
                    If rsFactura(FieldNames.Observaciones4) IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura(FieldNames.Observaciones4)) Then CFDIInfo.Observaciones4 = Convert.ToString(rsFactura(FieldNames.Observaciones4))
                    If rsFactura(FieldNames.Observaciones5) IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura(FieldNames.Observaciones5)) Then CFDIInfo.Observaciones5 = Convert.ToString(rsFactura(FieldNames.Observaciones5))

                Next

                Return CFDIInfo
            End If
        Catch ex As Exception
            Throw New Exception(String.Format("GetCFDIByUUID: {0}", ex.Message))
        End Try
        ' Reached only when BookName maps to no table.
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the BookName master rows whose comprobante detail row cites UUID as its related
    ''' CFDI, newest billing date first. The WHERE on the detail column lets through only masters
    ''' with a matching detail row, and each master appears once per such row. Returns an empty list
    ''' when BookName maps to no table, and resets HeaderTableName to the BookName table.
    ''' </summary>
    Public Function GetRelatedDocumentsFromAUUID(UUID As String) As List(Of CLS_gMaestraInfo)
        Try
            Dim bookDAL As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA With {.ConnectionString = ConnectionString}
            HeaderTableName = bookDAL.GetHeaderTableName(BookName)
            Dim cBookDAL As New AuditaNET.Core.DataLayer.CLS_gComprobanteSAT_DAL
            Dim ComprobanteTable = bookDAL.GetHeaderTableName(cBookDAL.BookName.ToString)
            Dim cpBookDAL As New CLS_ComplementosPagosSATDAL
            Dim ComplementosPagosTable = bookDAL.GetHeaderTableName(cpBookDAL.BookName2)
            Dim ComplementosPagosDocumentosTable = bookDAL.GetHeaderTableName(cpBookDAL.BookName3)
            Dim cfdiList As New List(Of CLS_gMaestraInfo)
            If Not String.IsNullOrEmpty(HeaderTableName) Then
                Dim cad_sql As System.Text.StringBuilder
                Dim tbPagos As DataTable

                cad_sql = New System.Text.StringBuilder
                cad_sql.AppendLine(String.Format("( "))
                cad_sql.AppendLine(String.Format("SELECT GM.* "))
                cad_sql.AppendLine(String.Format("FROM {0} GM ", HeaderTableName))
                ' Master and detail are joined on the detail's master id and the master's Num_doc,
                ' with the comprobante table taken from CLS_gComprobanteSAT_DAL.
                cad_sql.AppendLine(String.Format("LEFT OUTER JOIN {0} C ON C.{1} = GM.{2} ", ComprobanteTable, CLS_gComprobanteSATInfo.TABLEFieldNames.IdgMaestraSAT, CLS_gMaestraSATInfo.FieldNames.Num_doc))
                cad_sql.AppendLine(String.Format("WHERE C.{0} = '{1}' ", CLS_gComprobanteSATInfo.TABLEFieldNames.CfdiRelacionadoUUIDSAT, If(UUID, String.Empty).Replace("'", "''")))
                cad_sql.AppendLine(String.Format(") "))
                cad_sql.AppendLine(String.Format("ORDER BY FechaFacturacionSAT DESC "))
                tbPagos = SqlHelper.ExecuteDatatable(cad_sql.ToString, ConnectionString)
                ' Columns are read by their literal SAT names, so this mapping needs a table with
                ' the SAT column layout, whatever BookName resolves to.
                For Each rsFactura As DataRow In tbPagos.Rows

                    ' Unlike GetCFDIByUUID, text columns use ToString, which gives an empty string
                    ' for NULL. Moneda is left unset when blank, AgrupacionId is filled, and the
                    ' version column sets only Version.
                    Dim CFDIInfo As New CLS_gMaestraInfo
                    CFDIInfo.ID = Convert.ToInt32(rsFactura("Num_doc"))

                    If rsFactura("IdPDFSAT") IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura("IdPDFSAT")) Then CFDIInfo.IdPDF = Convert.ToInt32(rsFactura("IdPDFSAT"))
                    If rsFactura("AgrupacionIdSAT") IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura("AgrupacionIdSAT")) Then CFDIInfo.AgrupacionId = Convert.ToInt32(rsFactura("AgrupacionIdSAT"))
                    CFDIInfo.Año = Convert.ToInt32(rsFactura("AnioSAT"))
                    CFDIInfo.Mes = rsFactura("MesSAT").ToString
                    If rsFactura("CanceladoSAT") IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura("CanceladoSAT")) Then CFDIInfo.Cancelado = Convert.ToBoolean(rsFactura("CanceladoSAT"))
                    CFDIInfo.FechaTimbrado = Convert.ToDateTime(rsFactura("FechaTimbradoSAT"))
                    CFDIInfo.FechaFacturacion = Convert.ToDateTime(rsFactura("FechaFacturacionSAT"))
                    CFDIInfo.Origen = rsFactura("OrigenSAT").ToString
                    CFDIInfo.uuid = rsFactura("UUIDSAT").ToString
                    CFDIInfo.Serie = rsFactura("SerieSAT").ToString
                    CFDIInfo.Folio = rsFactura("FolioSAT").ToString
                    CFDIInfo.RFCEmisor = rsFactura("RFCEmisorSAT").ToString
                    CFDIInfo.RFCReceptor = rsFactura("RFCReceptorSAT").ToString
                    CFDIInfo.RazonSocialEmisor = rsFactura("RazonSocialEmisorSAT").ToString
                    CFDIInfo.RazonSocialReceptor = rsFactura("RazonSocialReceptorSAT").ToString
                    CFDIInfo.Subtotal = Convert.ToDouble(rsFactura("SubtotalSAT"))
                    CFDIInfo.Iva = Convert.ToDouble(rsFactura("IvaSAT"))
                    CFDIInfo.Total = Convert.ToDouble(rsFactura("TotalSAT"))
                    CFDIInfo.TipoComprobante = rsFactura("TipoComprobanteSAT").ToString
                    If rsFactura("MonedaSAT") IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura("MonedaSAT")) Then CFDIInfo.Moneda = rsFactura("MonedaSAT").ToString
                    CFDIInfo.TipoDeCambio = Convert.ToDouble(rsFactura("TipoCambioSAT"))
                    If rsFactura("InformacionSAT") IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura("InformacionSAT")) Then CFDIInfo.Informacion = rsFactura("InformacionSAT").ToString
                    If rsFactura("IsValidSAT") IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura("IsValidSAT")) Then CFDIInfo.IsValid = Convert.ToBoolean(rsFactura("IsValidSAT"))
                    If rsFactura("ClaveNominaSAT") IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura("ClaveNominaSAT")) Then CFDIInfo.ClaveNomina = rsFactura("ClaveNominaSAT").ToString
                    If rsFactura("TipoNominaSAT") IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura("TipoNominaSAT")) Then CFDIInfo.TipoNomina = rsFactura("TipoNominaSAT").ToString
                    If rsFactura("PeriodicidadPagoSAT") IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura("PeriodicidadPagoSAT")) Then CFDIInfo.PeriodicidadPago = rsFactura("PeriodicidadPagoSAT").ToString
                    If rsFactura("FechaPagoSAT") IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura("FechaPagoSAT").ToString) Then CFDIInfo.FechaPago = Convert.ToDateTime(rsFactura("FechaPagoSAT"))
                    If rsFactura("PolizaGeneradaSAT") IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura("PolizaGeneradaSAT").ToString) Then CFDIInfo.PolizaGenerada = Convert.ToBoolean(rsFactura("PolizaGeneradaSAT"))
                    If rsFactura("FechaGeneracionPolizaSAT") IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura("FechaGeneracionPolizaSAT").ToString) Then CFDIInfo.FechaGeneracionPoliza = Convert.ToDateTime(rsFactura("FechaGeneracionPolizaSAT"))
                    If rsFactura("CanceladoContabilizadoSAT") IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura("CanceladoContabilizadoSAT")) Then CFDIInfo.CanceladoContabilizado = Convert.ToBoolean(rsFactura("CanceladoContabilizadoSAT"))
                    If rsFactura("AcuseCanceladoSAT") IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura("AcuseCanceladoSAT")) Then CFDIInfo.AcuseCancelado = rsFactura("AcuseCanceladoSAT").ToString
                    If rsFactura("DescuentoSAT") IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura("DescuentoSAT")) Then CFDIInfo.Descuento = Convert.ToDouble(rsFactura("DescuentoSAT"))
                    If rsFactura("ISHPorcentajeSAT") IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura("ISHPorcentajeSAT")) Then CFDIInfo.ISHPorcentaje = Convert.ToDouble(rsFactura("ISHPorcentajeSAT"))
                    If rsFactura("ISHImporteSAT") IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura("ISHImporteSAT")) Then CFDIInfo.ISHImporte = Convert.ToDouble(rsFactura("ISHImporteSAT"))
                    If rsFactura("VersionSAT") IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura("VersionSAT")) Then CFDIInfo.Version = rsFactura("VersionSAT").ToString
                    If rsFactura("FormaDePagoSAT") IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura("FormaDePagoSAT")) Then CFDIInfo.FormaDePago = rsFactura("FormaDePagoSAT").ToString
                    If rsFactura("MetodoDePagoSAT") IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura("MetodoDePagoSAT")) Then CFDIInfo.MetodoDePago = rsFactura("MetodoDePagoSAT").ToString
                    If rsFactura("EstatusSAT") IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura("EstatusSAT")) Then CFDIInfo.EstatusSAT = rsFactura("EstatusSAT").ToString
                    If rsFactura("FechaIniSAT") IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura("FechaIniSAT")) Then CFDIInfo.FechaIniSAT = rsFactura("FechaIniSAT").ToString
                    If rsFactura("FechaCancelacionSAT") IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura("FechaCancelacionSAT")) Then CFDIInfo.FechaUltSAT = rsFactura("FechaCancelacionSAT").ToString
                    If rsFactura("MontoPagoSAT") IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura("MontoPagoSAT")) Then CFDIInfo.MontoPago = Convert.ToDecimal(rsFactura("MontoPagoSAT"))
                    If rsFactura("FechaCancelacionSAT") IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura("FechaCancelacionSAT").ToString) Then CFDIInfo.FechaCancelacion = Convert.ToDateTime(rsFactura("FechaCancelacionSAT"))
                    If rsFactura("FechaCambioEstatusSAT") IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura("FechaCambioEstatusSAT").ToString) Then CFDIInfo.FechaCambioEstatus = Convert.ToDateTime(rsFactura("FechaCambioEstatusSAT"))
                    If rsFactura("LugarExpedicionSAT") IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura("LugarExpedicionSAT")) Then CFDIInfo.LugarExpedicion = rsFactura("LugarExpedicionSAT").ToString
                    If rsFactura("ObservacionesSAT1") IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura("ObservacionesSAT1")) Then CFDIInfo.Observaciones1 = rsFactura("ObservacionesSAT1").ToString
                    If rsFactura("ObservacionesSAT2") IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura("ObservacionesSAT2")) Then CFDIInfo.Observaciones2 = rsFactura("ObservacionesSAT2").ToString
                    If rsFactura("ObservacionesSAT3") IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura("ObservacionesSAT3")) Then CFDIInfo.Observaciones3 = rsFactura("ObservacionesSAT3").ToString
                    If rsFactura("ObservacionesSAT4") IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura("ObservacionesSAT4")) Then CFDIInfo.Observaciones4 = rsFactura("ObservacionesSAT4").ToString
                    If rsFactura("ObservacionesSAT5") IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(rsFactura("ObservacionesSAT5")) Then CFDIInfo.Observaciones5 = rsFactura("ObservacionesSAT5").ToString

                    cfdiList.Add(CFDIInfo)
                Next
            End If
            Return cfdiList
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Writes Cancelado and AcuseCancelado of a CFDI back to the table that the last GetCFDIByUUID
    ''' of this instance read it from (the SAT master, or gMaestra after a fallback).
    ''' </summary>
    Public Sub Save(gMaestraInfo As CLS_gMaestraInfo)
        Try
            Dim bookDAL As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA With {.ConnectionString = ConnectionString}
            ' The SAT column names are chosen only when HeaderTableName equals the BookName table;
            ' after a gMaestra fallback the plain names apply.
            Dim FieldNames As CLS_gMaestraInfo.FieldNames = If(HeaderTableName = bookDAL.GetHeaderTableName(BookName), New CLS_gMaestraSATFieldNames, New CLS_gMaestraInfo.FieldNames)
            Dim sql As String = String.Format("UPDATE {0} SET {1} = @Cancelado, {2} = @Acuse WHERE {3} = @Id", HeaderTableName, FieldNames.Cancelado, FieldNames.AcuseCancelado, FieldNames.ID)
            ' Values travel as @ parameters, while the table and column names are spliced into the
            ' statement text.
            SqlHelper.ExecuteNonQuery(sql, ConnectionString, New Dictionary(Of String, Object) From {{"@Cancelado", gMaestraInfo.Cancelado}, {"@Acuse", gMaestraInfo.AcuseCancelado}, {"@Id", gMaestraInfo.ID}})
        Catch ex As Exception
            Throw New Exception(String.Format("Save: {0}", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' True when a cell value is neither DBNull nor blank once converted to text; Nothing counts as
    ''' blank.
    ''' </summary>
    Public Function ValidField(row As Object) As Boolean
        Try
            Return (row IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(row))
        Catch ex As Exception
            Throw New Exception(String.Format("ValidField: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Writes only AcuseCanceladoSAT of the BookName row whose Num_doc equals gMaestraInfo.ID. It
    ''' also sets HeaderTableName to that table, so a later Save uses the SAT column names. Does
    ''' nothing when BookName maps to no table.
    ''' </summary>
    Public Sub ActualizarAcuseSolicitudCancelacion(gMaestraInfo As CLS_gMaestraInfo)
        Try
            Dim bookDAL As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA With {.ConnectionString = ConnectionString}
            HeaderTableName = bookDAL.GetHeaderTableName(BookName)
            If Not String.IsNullOrWhiteSpace(HeaderTableName) Then
                Dim sql_command As New Text.StringBuilder

                sql_command.AppendLine(String.Format("UPDATE {0} SET", HeaderTableName))
                ' The acknowledgement is spliced into a quoted literal, so each single quote is
                ' swapped for a double-quote character rather than doubled: a'b is stored as a"b.
                ' A Nothing AcuseCancelado makes Replace throw, surfacing with the
                ' ActualizarCancelacion prefix.
                sql_command.AppendLine(String.Format("{0} = '{1}' ", CLS_gMaestraSATInfo.FieldNames.AcuseCanceladoSAT, gMaestraInfo.AcuseCancelado.Replace("'", Chr(34))))
                ' The ID goes in as a bare number.
                sql_command.AppendLine(String.Format("WHERE {0} = {1}", CLS_gMaestraSATInfo.FieldNames.Num_doc, gMaestraInfo.ID))
                SqlHelper.ExecuteNonQuery(sql_command.ToString, ConnectionString)
            End If
        Catch ex As Exception
            Throw New Exception(String.Format("ActualizarCancelacion: {0}", ex.Message))
        End Try
    End Sub

#End Region

End Class

End Namespace
