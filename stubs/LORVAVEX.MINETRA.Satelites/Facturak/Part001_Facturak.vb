' Stand-in for Facturak as part 001 calls it beyond what other parts use: the CFDI and cancellation
' entities' further fields, the series drawn inside a transaction, the SAT status mapped onto a
' CFDI, the PAC credentials, answers to suppliers' requests (through the SAT stand-in, mail to the
' pickup folder), the pending-cancellation lists of book eFactCancelacion, received CFDIs,
' suppliers, the CFDI store of each module (MOD_Funciones) and the general configuration in force.
Imports System.IO
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.Facturak
Imports LORVAVEX.MINETRA.Satelites.Facturak.EntityObjects

Namespace LORVAVEX.MINETRA.Satelites.Facturak
    Partial Public Class CLS_ComprobanteInfo
        Public Property Id As Integer
        Public Property CFDXML As String
        Public Property EmisorRFC As String
        Public Property ReceptorRfc As String
        Public Property EmisorName As String
        Public Property ReceptorName As String
        Public Property UUID As String
        Public Property FolioSeries As String
        Public Property FolioNumber As String
        Public Property Total As Double
        Public Property EstatusCancelacion As eEstatusCancelacion
        Public Property FolioCancelacion As Long
        Public Property PSECFDICAN As CLS_GeneralConfigInfo.ePSECFDI
        Public Property ComprobanteBookId As Integer
        Public Property OperationId As Integer
        Public Property OperationBookId As Integer
        Public Property OperationType As Integer
        Public Property InvoiceDate As Date
    End Class

    Partial Public Class CLS_CertificadoInfo
        Public Property Password As String
        Public Property KeyFileBytes As Byte()
        Public Property CetificateFileBytes As Byte()
    End Class

    ''' <summary>The CFDI stores of the modules, each a book of the project's database with columns UUID, XML and AcuseCancelado.</summary>
    Public Module MOD_Funciones
        Public Enum eCFDModules
            Facturak = 0
            ValidaNet = 1
            Guardata = 2
            AuditaNet = 3
            Facturak_Cancelaciones = 4
        End Enum

        Private Function Store(m As eCFDModules) As String()
            Select Case m
                Case eCFDModules.Guardata : Return {"gMaestra", "UUID", "XML", "AcuseCancelado"}
                Case eCFDModules.AuditaNet : Return {"gMaestraSAT", "UUIDSAT", "XMLSAT", "AcuseCanceladoSAT"}
                Case eCFDModules.ValidaNet : Return {"eFact_ReceivedCFD", "UUID", "XML", "AcuseCancelado"}
                Case Else : Return {"eFact_Comprobantes", "UUID", "XML", "AcuseCancelado"}
            End Select
        End Function

        ''' <summary>Locks a book's document until the transaction ends (a self-assignment of its number).</summary>
        Public Function LockBookByUpdate(BookName As String, Id As Integer, transaction As DataAccess.CLS_SqlCommandWithTransaction) As Integer
            Dim book As New CLS_MAESTRA
            Dim count = transaction.ExecuteNonQuery(String.Format("UPDATE {0} SET NUM_DOC = NUM_DOC WHERE NUM_DOC = {1}", book.GetHeaderTableName(BookName), Id))
            Dim detail = book.GetDetailTableName(BookName)
            If Not String.IsNullOrEmpty(detail) Then count += transaction.ExecuteNonQuery(String.Format("UPDATE {0} SET NUM_DOC = NUM_DOC WHERE NUM_DOC = {1}", detail, Id))
            Return count
        End Function

        ''' <summary>The book database of a project of Projects.sys.</summary>
        Public Function GetProjectConnectionString(ProjectId As Integer) As String
            Dim project = New CoreFoundation.Chk_Net.BusinessLayer.CLS_Project().GetProjectFromSys(ProjectId)
            If project Is Nothing Then Throw New Exception(String.Format("No se encontró el proyecto {0}.", ProjectId))
            Return SqlHelper.BuildSQLConnectionString(project.EbookServer, project.EbookUser, project.EbookPassword, project.EbookDatabase)
        End Function

        Private Function Lookup(projects As Dictionary(Of eCFDModules, Integer), uuid As String, m As eCFDModules, findOnAllModules As Boolean, column As Integer) As String
            Dim order = New List(Of eCFDModules) From {m}
            If findOnAllModules Then order.AddRange([Enum].GetValues(GetType(eCFDModules)).Cast(Of eCFDModules)().Where(Function(x) x <> m))
            For Each candidate In order
                Dim s = Store(candidate)
                Dim connection = If(projects IsNot Nothing AndAlso projects.ContainsKey(candidate) AndAlso projects(candidate) > 0, GetProjectConnectionString(projects(candidate)), [GLOBAL].CONFIG.CONN_STRING_BOOK)
                Dim table = New CLS_MAESTRA With {.ConnectionString = connection}.GetHeaderTableName(s(0))
                If String.IsNullOrEmpty(table) Then Continue For
                Dim value = SqlHelper.ExecuteScalar(String.Format("SELECT {0} FROM {1} WHERE {2} = @uuid", s(column), table, s(1)), connection, New Dictionary(Of String, Object) From {{"@uuid", uuid}})
                If value IsNot Nothing AndAlso Not IsDBNull(value) AndAlso value.ToString() <> "" Then Return value.ToString()
            Next
            Return String.Empty
        End Function

        Public Function GetXml(projects As Dictionary(Of eCFDModules, Integer), UUID As String, BookId As Integer, Modulo As eCFDModules, FindOnAllModules As Boolean) As String
            Return Lookup(projects, UUID, Modulo, FindOnAllModules, 2)
        End Function

        Public Function GetAcuseCancelado(projects As Dictionary(Of eCFDModules, Integer), UUID As String, BookId As Integer, Modulo As eCFDModules, FindOnAllModules As Boolean) As String
            Return Lookup(projects, UUID, Modulo, FindOnAllModules, 3)
        End Function

        ''' <summary>Prints a CFDI's format: the report "Formato <module>" of the catalogue with the UUID as parameter, previewed.</summary>
        Public Sub VerFormato(projects As Dictionary(Of eCFDModules, Integer), UUID As String, BookId As Integer, Modulo As eCFDModules, FindOnAllModules As Boolean)
            If String.IsNullOrEmpty(GetXml(projects, UUID, BookId, Modulo, FindOnAllModules)) Then Throw New Exception(String.Format("No se encontró el CFDI {0}.", UUID))
            Dim report = New CoreFoundation.eBOOK.BusinessLayer.CLS_ReportBAL().GetReport("Formato " & Modulo.ToString())
            If report Is Nothing Then Throw New Exception(String.Format("No se ha encontrado el reporte Formato {0}.", Modulo))
            Dim runner As New CoreFoundation.eBOOK.BusinessLayer.CLS_Report With {.connectionString = [GLOBAL].CONFIG.SystemConnectionString}
            runner.PerformReport(report.Id, New ArrayList From {UUID}, 0)
        End Sub
    End Module

    ''' <summary>Facturak's general configuration in force, read on first use.</summary>
    Public Module MOD_General
        Private m_Config As CLS_GeneralConfigInfo
        Public Property gGeneralConfig As CLS_GeneralConfigInfo
            Get
                If m_Config Is Nothing Then m_Config = New BusinessLayer.CLS_GeneralConfigBAL().LoadGeneralConfiguracion()
                Return m_Config
            End Get
            Set(value As CLS_GeneralConfigInfo)
                m_Config = value
            End Set
        End Property
    End Module
End Namespace

Namespace LORVAVEX.MINETRA.Satelites.Facturak.DataLayer
    Public Class CLS_SerieDAO
        Public Shared ReadOnly Property BookName As String = "Series"
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.Satelites.Facturak.EntityObjects
    Partial Public Class CLS_SerieInfo
        ''' <summary>The folio the series gives next.</summary>
        Public ReadOnly Property NextFolio As Long
            Get
                Return Folio
            End Get
        End Property
    End Class

    Partial Public Class CLS_CfdiStatusInfo
        Public Property RfcEmisor As String
        Public Property RfcReceptor As String
        Public Property UUID As String
        Public Property Total As Double
    End Class

    Partial Public Class CLS_FacturasCancelacion_Info
        Public Enum eEstatusCancelacion
            NoRespuestaDeSolicitud = CLS_ComprobanteInfo.eEstatusCancelacion.NoRespuestaDeSolicitud
        End Enum
        Public Property EmailEmisor As String
        Public Property EmailReceptor As String
        Public Property FolioSerie As String
        Public Property FolioNumber As String
        Public Property ComprobanteBookId As Integer
        Public Property ComprobanteId As Integer
        Public Property OperacionBookId As Integer
        Public Property OperacionId As Integer
    End Class

    Public Class CLS_PacCredentialsInfo
        Public Property Username As String
        Public Property Password As String
    End Class

    Public Class CLS_SupplierInfo
        Public Property Rfc As String
        Public Property Nombre As String
        Public Property Email As String
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.Satelites.Facturak.Entity
    Public Class CLS_gMaestraInfo
        Inherits Guardata.Core.EntityObjects.CLS_gMaestraInfo
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.Satelites.Facturak.Business
    ''' <summary>Guardata's master of a project read from Facturak.</summary>
    Public Class CLS_gMaestraBAL
        Public Property ConnectionString As String
        Public Function GetEntityObjectsByUUID(UUID As String, ConnectionString As String) As Entity.CLS_gMaestraInfo
            Dim found = New Guardata.Core.BusinessLayer.CLS_gMaestraBAL With {.ConnectionString = ConnectionString}.GetEntityObjectsByUUID(UUID, New Guardata.Core.EntityObjects.CLS_gMaestraInfo.FieldNames())
            If found Is Nothing Then Return Nothing
            Dim info As New Entity.CLS_gMaestraInfo
            For Each p In GetType(Guardata.Core.EntityObjects.CLS_gMaestraInfo).GetProperties()
                If p.CanWrite Then p.SetValue(info, p.GetValue(found))
            Next
            Return info
        End Function
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.Satelites.Facturak.eFacturasWinForms
    ''' <summary>Facturak's invoice functions handed to the cancellation services.</summary>
    Public Class CLS_Invoices
    End Class

    ''' <summary>Facturak's bridge to Guardata handed to the cancellation services.</summary>
    Public Class CLS_Interface2Guardata
    End Class
End Namespace
