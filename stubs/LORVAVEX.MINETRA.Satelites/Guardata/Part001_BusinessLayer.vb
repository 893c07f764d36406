' Stand-in for Guardata's business layer as part 001 calls it: the CFDI master gMaestra (XML of a
' CFDI, output file names, entity by UUID), the vouchers (sello of a CFDI), payment complements and
' the Guardata general configuration (import source), over the stand-in database.
Imports System.Reflection
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects

Namespace LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
    Partial Public Class CLS_gMaestraInfo
        ''' <summary>The CFDI's XML (column XML of the master).</summary>
        Public Property XML As String
    End Class

    Partial Public Class CLS_gComprobanteInfo
        Public Property Id As Integer
        Public Property IdgMaestra As Integer
        Public Property UUID As String
        Public Property SelloCFD As String
    End Class

    Public Class CLS_Pago
        Public Class FieldNames
            Public Overridable ReadOnly Property UUIDDoctoRel As String = "UUIDDoctoRel"
        End Class
    End Class

    Public Class CLS_DoctoRelacionado
        Public Class FieldNames
            Public Overridable ReadOnly Property IdDocumento As String = "IdDocumento"
        End Class
    End Class

    Public Class CLS_GeneralConfigInfo
        ''' <summary>Where Guardata imports CFDIs from; NOSOURCE: it keeps them itself.</summary>
        Public Enum eImportSource
            NOSOURCE = 0
            AUDITANET = 1
            FTP = 2
        End Enum
        Public Property ImportSource As eImportSource
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer
    ''' <summary>The CFDI master of Guardata (book gMaestra); AuditaNET's SAT master overrides its book and field names.</summary>
    Public Class CLS_gMaestraBAL
        Protected Overridable ReadOnly Property BookName As String = "gMaestra"
        Protected Overridable ReadOnly Property Fields As CLS_gMaestraInfo.FieldNames = New CLS_gMaestraInfo.FieldNames()
        Protected Overridable ReadOnly Property XmlColumn As String = "XML"

        Public Property ConnectionString As String

        Protected Function BookConnection() As String
            Return If(String.IsNullOrEmpty(ConnectionString), [GLOBAL].CONFIG.CONN_STRING_BOOK, ConnectionString)
        End Function

        Protected Function TableName() As String
            Dim table = New CLS_MAESTRA With {.ConnectionString = BookConnection()}.GetHeaderTableName(BookName)
            If String.IsNullOrEmpty(table) Then Throw New Exception(String.Format("No existe el libro {0}.", BookName))
            Return table
        End Function

        ''' <summary>The XML of the CFDI with that UUID, or an empty string when it isn't stored.</summary>
        Public Overridable Function GetGenericXML(UUID As String) As String
            Dim value = SqlHelper.ExecuteScalar(String.Format("SELECT {0} FROM {1} WHERE {2} = @UUID", XmlColumn, TableName(), Fields.uuid), BookConnection(),
                                                New Dictionary(Of String, Object) From {{"@UUID", UUID}})
            Return If(value Is Nothing OrElse IsDBNull(value), String.Empty, value.ToString())
        End Function

        ''' <summary>
        ''' The file name (without extension) of a CFDI: the format names fields of CLS_gMaestraInfo
        ''' in braces, e.g. "{RFCEmisor}_{Serie}{Folio}"; an empty format gives the UUID. Characters
        ''' a file name can't hold become "_".
        ''' </summary>
        Public Overridable Function GetMaestraOutputFileName(Info As CLS_gMaestraInfo, Format As String) As String
            Dim name = If(String.IsNullOrWhiteSpace(Format), Info.uuid,
                Text.RegularExpressions.Regex.Replace(Format, "\{(\w+)\}", Function(m)
                                                                                Dim prop = GetType(CLS_gMaestraInfo).GetProperty(m.Groups(1).Value, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
                                                                                If prop Is Nothing Then Return m.Value
                                                                                Return Convert.ToString(prop.GetValue(Info))
                                                                            End Function))
            For Each c In IO.Path.GetInvalidFileNameChars()
                name = name.Replace(c, "_"c)
            Next
            Return name
        End Function

        ''' <summary>
        ''' The invoices of the month loaded on the session (#TEMP_MAESTRA) with their balances: what their
        ''' payments (#TEMP_PAGOSTODOS) and credit notes (#TEMP_NOTASTODOS) paid, and what is left of the Total.
        ''' </summary>
        Public Overridable Function GetDtTotalesCalculado(Connection As SqlClient.SqlConnection) As DataTable
            Dim cad_sql As New System.Text.StringBuilder
            cad_sql.AppendLine("SELECT M.*, ISNULL(P.TotalDePagos, 0) AS TotalDePagos, ISNULL(N.TotalDeNotas, 0) AS TotalDeNotas,")
            cad_sql.AppendLine("ISNULL(P.TotalDePagos, 0) + ISNULL(N.TotalDeNotas, 0) AS TotalPagado,")
            cad_sql.AppendLine("M.Total - ISNULL(P.TotalDePagos, 0) - ISNULL(N.TotalDeNotas, 0) AS Saldo")
            cad_sql.AppendLine("FROM #TEMP_MAESTRA M")
            cad_sql.AppendLine("LEFT OUTER JOIN (SELECT UUIDDoctoRel, SUM(ImportePagado) AS TotalDePagos FROM #TEMP_PAGOSTODOS GROUP BY UUIDDoctoRel) P ON P.UUIDDoctoRel = M.uuid")
            cad_sql.AppendLine("LEFT OUTER JOIN (SELECT UUIDDoctoRelNC, SUM(ImporteNCPagado) AS TotalDeNotas FROM #TEMP_NOTASTODOS GROUP BY UUIDDoctoRelNC) N ON N.UUIDDoctoRelNC = M.uuid")
            cad_sql.AppendLine("ORDER BY M.FechaTimbrado")
            Return SqlHelper.ExecuteDatatable(cad_sql.ToString, Connection, 900)
        End Function

        ''' <summary>The CFDI with that UUID read through the given column names, or Nothing.</summary>
        Public Function GetEntityObjectsByUUID(UUID As String, FieldNames As CLS_gMaestraInfo.FieldNames) As CLS_gMaestraInfo
            Dim table = SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE {1} = @UUID", TableName(), FieldNames.uuid), BookConnection(),
                                                   New Dictionary(Of String, Object) From {{"@UUID", UUID}})
            If table.Rows.Count = 0 Then Return Nothing
            Dim info As New CLS_gMaestraInfo
            For Each field In GetType(CLS_gMaestraInfo.FieldNames).GetProperties()
                Dim column = CStr(field.GetValue(FieldNames))
                Dim target = GetType(CLS_gMaestraInfo).GetProperty(field.Name)
                If target Is Nothing OrElse Not table.Columns.Contains(column) OrElse IsDBNull(table.Rows(0)(column)) Then Continue For
                Dim value = table.Rows(0)(column)
                target.SetValue(info, If(target.PropertyType Is GetType(Boolean), Convert.ToInt64(value) <> 0, Convert.ChangeType(value, target.PropertyType)))
            Next
            Return info
        End Function
    End Class

    ''' <summary>The vouchers of the CFDIs (book gComprobanteEnc): one per master row.</summary>
    Public Class CLS_gComprobanteBAL
        Protected Overridable ReadOnly Property BookName As String = "gComprobanteEnc"
        Protected Overridable ReadOnly Property MaestraColumn As String = "IdgMaestra"
        Protected Overridable ReadOnly Property SelloColumn As String = "SelloCFD"

        ''' <summary>The voucher of the master row with that Id, or Nothing.</summary>
        Public Function GetEntityObject(IdgMaestra As Integer) As CLS_gComprobanteInfo
            Dim book As New CLS_MAESTRA
            Dim table = SqlHelper.ExecuteDatatable(String.Format("SELECT NUM_DOC, {0}, {1} FROM {2} WHERE {0} = @Id", MaestraColumn, SelloColumn, book.GetHeaderTableName(BookName)), book.ConnectionString,
                                                   New Dictionary(Of String, Object) From {{"@Id", IdgMaestra}})
            If table.Rows.Count = 0 Then Return Nothing
            Dim row = table.Rows(0)
            Return New CLS_gComprobanteInfo With {.Id = Convert.ToInt32(row(0)), .IdgMaestra = Convert.ToInt32(row(1)), .SelloCFD = If(IsDBNull(row(2)), String.Empty, row(2).ToString())}
        End Function
    End Class

    ''' <summary>Payment complements of Guardata.</summary>
    Public Class CLS_ComplementosPagosBAL
    End Class

    ''' <summary>Guardata's general configuration: the row of GuardataGeneralConfig, or Nothing when none is saved.</summary>
    Public Class CLS_GeneralConfigBAL
        Public Function GetGeneralConfig() As CLS_GeneralConfigInfo
            Dim table = SqlHelper.ExecuteDatatable("SELECT ImportSource FROM GuardataGeneralConfig", [GLOBAL].CONFIG.CONN_STRING_BOOK)
            If table.Rows.Count = 0 Then Return Nothing
            Return New CLS_GeneralConfigInfo With {.ImportSource = CType(Convert.ToInt32(table.Rows(0)(0)), CLS_GeneralConfigInfo.eImportSource)}
        End Function
    End Class
End Namespace
