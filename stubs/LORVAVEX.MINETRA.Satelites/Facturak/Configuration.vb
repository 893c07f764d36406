' Stand-in for Facturak's configuration books on the stand-in database: general configuration
' (GeneralConfig), PAC account (ConfiguracionPac: UsuarioPAC, PasswordPAC), certificates (Certificados), series (Series), folio
' control (FoliosControl), consumed folios (FoliosConsumidos) and CFDI types (TipoOperacion). Each
' BAL gives its book's structure and reads or seeds its rows.
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.Facturak
Imports LORVAVEX.MINETRA.Satelites.Facturak.EntityObjects

Namespace LORVAVEX.MINETRA.Satelites.Facturak.EntityObjects
    Public Class CLS_ConfiguracionPacInfo
        Public Property Usuario As String
        Public Property Password As String
    End Class

    Public Class CLS_SerieInfo
        Public Property Id As Integer
        Public Property Serie As String
        Public Property Folio As Integer
        Public Property Descripcion As String
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.Satelites.Facturak
    Public Class CLS_CertificadoInfo
        Public Property PfxFile As String
        Public Property PfxPassword As String
        Public Property FechaInicial As Date
        Public Property FechaFinal As Date
    End Class

    Public Class CLS_FoliosControlInfo
        Public Property FoliosComprados As Integer
        Public Property FolioConsumidos As Integer
    End Class

    Public Class CLS_CertificadoBAL
        Private Const BookName As String = "Certificados"

        Public Function GetCertificateBookStructure(assemblyName As String) As CLS_BookStructure
            Return BookStructures.Make(assemblyName, BookName, "Certificados de sello digital", {"PfxFile", "TEXTO"}, {"PfxPassword", "TEXTO"}, {"FechaInicial", "FECHA"}, {"FechaFinal", "FECHA"})
        End Function

        Public Function CheckIfBookExists() As Boolean
            Return New CLS_Book().GetBook(BookName) IsNot Nothing
        End Function

        Public Sub CreateBook()
            Call New CLS_Book().CreateBook(GetCertificateBookStructure("Facturak"))
        End Sub

        Public Sub CheckFields()
            CreateBook()
        End Sub

        Public Sub AlterTableCertificateTable()
            CreateBook()
        End Sub

        ''' <summary>The certificate in force on that date, or Nothing.</summary>
        Public Function GetCertificadoActivo(fecha As Date) As CLS_CertificadoInfo
            Return Read(Of CLS_CertificadoInfo)(BookName, "FechaInicial <= @fecha AND FechaFinal >= @fecha", New Dictionary(Of String, Object) From {{"@fecha", fecha}})
        End Function
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer
    Public Class CLS_GeneralConfigBAL
        Private Const BookName As String = "GeneralConfig"

        Public Function GetBookStructure(assemblyName As String) As CLS_BookStructure
            Return BookStructures.Make(assemblyName, BookName, "Configuración general", {"CFDIEnProduccion", "SINO"}, {"CFDVersion", "NUMERO"}, {"PSECFDI", "NUMERO"})
        End Function

        ''' <summary>The configuration row; a test-mode CFDI 4.0 configuration while there is none.</summary>
        Public Function LoadGeneralConfiguracion() As CLS_GeneralConfigInfo
            Return If(Read(Of CLS_GeneralConfigInfo)(BookName, "1 = 1"), New CLS_GeneralConfigInfo)
        End Function

        Public Sub VerifyGuardataSetup()
            If Rows(BookName, "1 = 1").Rows.Count = 0 Then Insert(BookName, Values(BookName, New CLS_GeneralConfigInfo))
        End Sub
    End Class

    Public Class CLS_ConfiguracionPacBAL
        Private Const BookName As String = "ConfiguracionPac"

        Public Shared Function GetBookStructure(assemblyName As String) As CLS_BookStructure
            Return BookStructures.Make(assemblyName, BookName, "Configuración del PAC", {"UsuarioPAC", "TEXTO"}, {"PasswordPAC", "TEXTO"})
        End Function

        ''' <summary>Adds the empty PAC account row when the book has none.</summary>
        Public Shared Sub DefaultValue()
            If Rows(BookName, "1 = 1").Rows.Count = 0 Then Insert(BookName, New Dictionary(Of String, Object) From {{"UsuarioPAC", ""}, {"PasswordPAC", ""}})
        End Sub

        Public Function GetConfiguracionPAC() As CLS_ConfiguracionPacInfo
            Dim t = Rows(BookName, "1 = 1")
            If t.Rows.Count = 0 Then Return New CLS_ConfiguracionPacInfo
            Return New CLS_ConfiguracionPacInfo With {.Usuario = t.Rows(0)("UsuarioPAC").ToString(), .Password = t.Rows(0)("PasswordPAC").ToString()}
        End Function
    End Class

    Public Class CLS_SerieBAL
        Private Const BookName As String = "Series"
        Public Property ConnectionString As String

        Public Function GetSeriesBookStructure(assemblyName As String) As CLS_BookStructure
            Return BookStructures.Make(assemblyName, BookName, "Series y folios", {"Serie", "CLAVE"}, {"Folio", "NUMERO"}, {"Descripcion", "TEXTO"})
        End Function

        ''' <summary>The series with that folio, read inside the caller's transaction; Nothing when it doesn't exist. Folio 0 takes the series' next folio: the series and the consumed folios advance (on a connection of their own: the stand-in database takes one writer at a time, and the caller saves on other connections before it commits).</summary>
        Public Function GetSerieFolio(serie As String, folio As Integer, transaction As PROCNASA.DataAccess.CLS_SqlCommandWithTransaction, lockRow As Boolean) As CLS_SerieInfo
            Dim maestra = New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA()
            Dim params = New Dictionary(Of String, Object) From {{"@serie", serie}, {"@folio", folio}}
            Dim t = transaction.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE Serie = @serie AND (@folio = 0 OR Folio = @folio)", maestra.GetHeaderTableName(BookName)), params)
            If t.Rows.Count > 0 AndAlso folio = 0 Then
                SqlHelper.ExecuteNonQuery(String.Format("UPDATE {0} SET Folio = Folio + 1 WHERE Serie = @serie", maestra.GetHeaderTableName(BookName)), Connection(), params)
                SqlHelper.ExecuteNonQuery(String.Format("UPDATE {0} SET FolioConsumidos = FolioConsumidos + 1 WHERE NUM_DOC > 0", maestra.GetHeaderTableName("FoliosControl")), Connection())
            End If
            Return If(t.Rows.Count = 0, Nothing, Fill(Of CLS_SerieInfo)(t.Rows(0)))
        End Function
    End Class

    Public Class CLS_FoliosControlBAL
        Private Const BookName As String = "FoliosControl"
        Public Property ConnectionString As String

        Public Function GetBookStructure(assemblyName As String) As CLS_BookStructure
            Return BookStructures.Make(assemblyName, BookName, "Control de folios", {"FoliosComprados", "NUMERO"}, {"FolioConsumidos", "NUMERO"})
        End Function

        ''' <summary>Starts the folio count (none bought, none used) when the book holds none.</summary>
        Public Sub SetFoliosControl()
            If Rows(BookName, "1 = 1").Rows.Count = 0 Then Insert(BookName, New Dictionary(Of String, Object) From {{"FoliosComprados", 0}, {"FolioConsumidos", 0}})
        End Sub

        Public Function GetFoliosControl(transaction As PROCNASA.DataAccess.CLS_SqlCommandWithTransaction) As CLS_FoliosControlInfo
            Dim t = transaction.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE NUM_DOC > 0", New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA().GetHeaderTableName(BookName)))
            Return If(t.Rows.Count = 0, Nothing, Fill(Of CLS_FoliosControlInfo)(t.Rows(0)))
        End Function
    End Class

    Public Class CLS_FoliosConsumidos_BAL
        Public Function GetBookStructure(assemblyName As String) As CLS_BookStructure
            Return BookStructures.Make(assemblyName, "FoliosConsumidos", "Folios consumidos", {"UUID", "CLAVE"}, {"Fecha", "FECHA"}, {"Usuario", "TEXTO"})
        End Function
    End Class

    Public Class CLS_TipoComprobanteBAL
        Private Const BookName As String = "TipoOperacion"

        Public Function GetTipoOperacionBookStructure() As CLS_BookStructure
            Return BookStructures.Make("Facturak", BookName, "Tipos de comprobante", {"Clave", "CLAVE"}, {"Descripcion", "TEXTO"}, {"Reporte", "TEXTO"})
        End Function

        ''' <summary>Adds the report field to the book of CFDI types.</summary>
        Public Sub AlterTableFieldReport()
            Call New CLS_Book().CreateBook(GetTipoOperacionBookStructure())
        End Sub

        ''' <summary>Adds the SAT's CFDI types the book lacks.</summary>
        Public Sub VerifyDefaultCFDTypes()
            For Each t In {({"I", "Ingreso"}), ({"E", "Egreso"}), ({"P", "Pago"}), ({"T", "Traslado"}), ({"N", "Nómina"})}
                If Rows(BookName, "Clave = @c", New Dictionary(Of String, Object) From {{"@c", t(0)}}).Rows.Count = 0 Then Insert(BookName, New Dictionary(Of String, Object) From {{"Clave", t(0)}, {"Descripcion", t(1)}})
            Next
        End Sub
    End Class
End Namespace
