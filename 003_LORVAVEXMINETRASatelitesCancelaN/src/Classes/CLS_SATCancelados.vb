' Drives a hidden WebBrowser through the SAT CFDI portal to find cancelled invoices, download
' their two cancellation receipt PDFs and store each one as a cancellation record through the
' business-layer classes. The flow is event-driven: every handler sets CurrentStep before it
' navigates, and SATWebBrowser_DocumentCompleted dispatches on that step when the next page
' finishes loading. The chain runs from the SAT main page to the portal, then to the eFirma login,
' then to an issued or received search, and ends at logout. A search runs either by date ranges,
' which are bisected whenever the portal shows its result-limit notice, or by the UUIDS list,
' which is consumed from the front. Each search fills the shared result table, and
' DownloadInvoicesFiles reads it row by row.
Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Facturak.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Facturak.AtenticoFacturacion_1_1.Comprobante
Imports LORVAVEX.MINETRA.Satelites.Facturak
Imports LORVAVEX.MINETRA.Satelites.Facturak.Business
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports mshtml
Imports System.Net
Imports LORVAVEX.MINETRA.Satelites.CancelaNET.BusinessLayer

Namespace Classes
''' <summary>
''' State machine over one hidden browser. CurrentStep, DateList, DateTupleList and UUIDS are shared
''' by the handlers, so only one process should run per instance at a time.
''' </summary>
Public Class CLS_SATCancelados
    Inherits CLS_SatWebBase
    ''' <summary>
    ''' Element ids of the portal pages, looked up with GetElementById. The issued and received
    ''' pages reuse several identical ids.
    ''' </summary>
    Structure Controls
        Structure InitialPage
            Public Const FIELButton As String = "buttonFiel"
        End Structure
        Structure MainPage
            Public Const FacturasList As String = "menu-1462228482469"
        End Structure
        ''' <summary>
        ''' Issued search: a from/to date pair, each with its own hour, minute and second selects.
        ''' </summary>
        Structure FacturasEmitidas
            Public Const UUIDRadioInput As String = "ctl00_MainContent_RdoFolioFiscal"
            Public Const UUIDTextInput As String = "ctl00_MainContent_TxtUUID"
            Public Const FechaEmisionRadioInput As String = "ctl00_MainContent_RdoFechas"
            Public Const ContentErrorsDiv As String = "ctl00_MainContent_PnlErrores"
            Public Const EstatusComprobanteSelect As String = "ctl00_MainContent_DdlEstadoComprobante"
            Public Const BuscarButton As String = "ctl00_MainContent_BtnBusqueda"
            Public Const LimitLabel As String = "ctl00_MainContent_PnlLimiteRegistros"
            Public Const SinResultados As String = "ctl00_MainContent_PnlNoResultados"
            Public Const ResultadosCFDITable As String = "ctl00_MainContent_tblResult"
            Structure FechaInicial
                Public Const FechaInput As String = "ctl00_MainContent_CldFechaInicial2_Calendario_text"
                Public Const HoraSelect As String = "ctl00_MainContent_CldFechaInicial2_DdlHora"
                Public Const MinutoSelect As String = "ctl00_MainContent_CldFechaInicial2_DdlMinuto"
                Public Const SegundoSelect As String = "ctl00_MainContent_CldFechaInicial2_DdlSegundo"

            End Structure
            Structure FechaFinal
                Public Const FechaInput As String = "ctl00_MainContent_CldFechaFinal2_Calendario_text"
                Public Const HoraSelect As String = "ctl00_MainContent_CldFechaFinal2_DdlHora"
                Public Const MinutoSelect As String = "ctl00_MainContent_CldFechaFinal2_DdlMinuto"
                Public Const SegundoSelect As String = "ctl00_MainContent_CldFechaFinal2_DdlSegundo"
            End Structure
        End Structure
        ''' <summary>
        ''' Received search: one calendar day chosen through year, month and day selects, narrowed
        ''' by a start and an end time of day.
        ''' </summary>
        Structure FacturasRecibidas
            Public Const UUIDRadioInput As String = "ctl00_MainContent_RdoFolioFiscal"
            Public Const UUIDTextInput As String = "ctl00_MainContent_TxtUUID"
            Public Const FechaEmisionRadioInput As String = "ctl00_MainContent_RdoFechas"
            Public Const AnioSelect As String = "DdlAnio"
            Public Const MesSelect As String = "ctl00_MainContent_CldFecha_DdlMes"
            Public Const DiaSelect As String = "ctl00_MainContent_CldFecha_DdlDia"
            Public Const EstatusComprobanteSelect As String = "ctl00_MainContent_DdlEstadoComprobante"
            Public Const BuscarButton As String = "ctl00_MainContent_BtnBusqueda"
            Public Const ResultadosCFDITable As String = "ctl00_MainContent_tblResult"
            Public Const LimitLabel As String = "ctl00_MainContent_PnlLimiteRegistros"
            Structure HoraInicial
                Public Const HoraSelect As String = "ctl00_MainContent_CldFecha_DdlHora"
                Public Const MinutoSelect As String = "ctl00_MainContent_CldFecha_DdlMinuto"
                Public Const SegundoSelect As String = "ctl00_MainContent_CldFecha_DdlSegundo"
            End Structure
            Structure HoraFinal
                Public Const HoraSelect As String = "ctl00_MainContent_CldFecha_DdlHoraFin"
                Public Const MinutoSelect As String = "ctl00_MainContent_CldFecha_DdlMinutoFin"
                Public Const SegundoSelect As String = "ctl00_MainContent_CldFecha_DdlSegundoFin"
            End Structure
        End Structure
    End Structure
    ''' <summary>
    ''' Absolute addresses. DocumentCompleted matches these with Contains, so a change here also
    ''' changes which page loads advance the flow.
    ''' </summary>
    Structure Links
        Public Const MaingPage As String = "https://www.sat.gob.mx/empresas/iniciar-sesion"
        Public Const InitialPageBase As String = "https://cfdiau.sat.gob.mx/nidp/wsfed/ep?id=SATUPCFDiCon"
        ''' <summary>
        ''' Not navigated to directly. It only gates the Login step in DocumentCompleted, while the
        ''' actual jump is made by the script injected in GoToLoginPage.
        ''' </summary>
        Public Const LoginPageBase As String = "https://cfdiau.sat.gob.mx/nidp/app/login?id=SATx509Custom"
        Public Const PortalCFDIBase As String = "https://portalcfdi.facturaelectronica.sat.gob.mx/"
        Public Const FacturasEmitidasPage As String = "https://portalcfdi.facturaelectronica.sat.gob.mx/ConsultaEmisor.aspx"
        Public Const FacturasRecibidasPage As String = "https://portalcfdi.facturaelectronica.sat.gob.mx/ConsultaReceptor.aspx"
        Public Const LogoutPage As String = "https://portalcfdi.facturaelectronica.sat.gob.mx/logout.aspx?salir=y"
    End Structure
    ''' <summary>
    ''' One value per page-load handler. Logout is pinned to 10, and all other members take 0 to 6
    ''' in declaration order.
    ''' </summary>
    Enum Steps
        GoToInitialPage
        GoToLoginPage
        Login
        OnGetCanceledInvoicesIssued
        OnGetCanceledInvoicesReceived
        OnGetUUIDIssued
        OnGetUUIDReceived
        Logout = 10
    End Enum
    ''' <summary>
    ''' The aliases share the values of the first two members, so every alias lands in the same Case
    ''' of PerformPage. GetUUIDIssued (2) matches no Case there.
    ''' </summary>
    Enum Process
        CanceledInvoicesIssued
        CanceledInvoicesReceived
        GetUUIDIssued
        Emitidos = CanceledInvoicesIssued
        SATEmitidos = CanceledInvoicesIssued
        GetEmitidasAcuse = CanceledInvoicesIssued
        GetEmitidaAcuseUUID = CanceledInvoicesIssued
        DescargarAcuseDeCancelacionPendiente = CanceledInvoicesIssued
        Recibidos = CanceledInvoicesReceived
        SATRecibidos = CanceledInvoicesReceived
        GetRecibidasAcuse = CanceledInvoicesReceived
        DescargarAcuseDeCancelacionFinalizados = CanceledInvoicesReceived
    End Enum
    ''' <summary>
    ''' Written just before each Navigate call so the resulting DocumentCompleted knows which
    ''' handler to run.
    ''' </summary>
    Private CurrentStep As Steps
    ''' <summary>
    ''' Sorted list of date boundaries. Items 0 and 1 are the range searched next. The list shrinks
    ''' from the front and grows by inserting midpoints, and it is exhausted when one item is left.
    ''' </summary>
    Private DateList As List(Of DateTime)
    ''' <summary>
    ''' Work queue for received searches: a day plus start and end seconds into that day. Item 0 is
    ''' always the slot searched next.
    ''' </summary>
    Private DateTupleList As List(Of Tuple(Of DateTime, Integer, Integer))
    Dim LoginAttempt As Integer
    Public Property InitialDate As DateTime
    Public Property EndDate As DateTime
    ''' <summary>
    ''' When non-empty, PerformPage picks the UUID search instead of the date search. Handlers
    ''' remove entries from the front as they go.
    ''' </summary>
    Public Property UUIDS As List(Of String)
    ''' <summary>
    ''' Destination for kept PDFs when IsKeepFiles is set. If left blank, DownloadInvoicesFiles
    ''' defaults it to the same Temp folder used for downloads.
    ''' </summary>
    Public Property DownloadPath As String
    Public Property CurrentProcess As Process
    Public Property InitialYear As Integer
    Public Property EndYear As Integer
    ''' <summary>
    ''' Rebuilt empty by CreateTableFiles at the start of each date search.
    ''' </summary>
    Public dtFiles As DataTable
    ''' <summary>
    ''' After a PDF is attached to its record, True moves it to DownloadPath and False deletes it.
    ''' </summary>
    Public Property IsKeepFiles As Boolean
    Public Sub New()
        LoginAttempt = 0
    End Sub

    ''' <summary>
    ''' Hands the browser to the base class, which owns HideWebBrowser and its events.
    ''' </summary>
    Public Sub New(webBrowser As WebBrowser)
        MyBase.New(webBrowser)
        LoginAttempt = 0
    End Sub

    ''' <summary>
    ''' Replaces dtFiles with a new empty table of this schema on every call, discarding any earlier
    ''' rows.
    ''' </summary>
    Private Sub CreateTableFiles()
        dtFiles = New DataTable()
        dtFiles.Columns.Add("Folio", GetType(String))
        dtFiles.Columns.Add("RFCEmisor", GetType(String))
        dtFiles.Columns.Add("RazonSocialEmisor", GetType(String))
        dtFiles.Columns.Add("RFCReceptor", GetType(String))
        dtFiles.Columns.Add("RazonSocialReceptor", GetType(String))
        dtFiles.Columns.Add("FechaEmision", GetType(DateTime))
        dtFiles.Columns.Add("FechaCertificacion", GetType(DateTime))
        dtFiles.Columns.Add("Pac", GetType(String))
        dtFiles.Columns.Add("Total", GetType(Decimal))
        dtFiles.Columns.Add("TipoComprobante", GetType(String))
        dtFiles.Columns.Add("EstatusCancelacion", GetType(String))
        dtFiles.Columns.Add("EstatusCFDI", GetType(String))
        dtFiles.Columns.Add("EstatusProcesoCancelacion", GetType(String))
        dtFiles.Columns.Add("FechaCancelacion", GetType(DateTime))
        dtFiles.Columns.Add("Descargado", GetType(Boolean))
    End Sub

    ''' <summary>
    ''' Entry point. It loads the FIEL settings from the database, fetches the certificate and key
    ''' files, then starts the chain by navigating to the main page. When WaitForFinish is set, it
    ''' blocks until the chain finishes or times out, then rethrows any stored ErrorMessage. Like
    ''' the other members here, it wraps every failure in a new exception prefixed with its own
    ''' name, so messages read as a call path.
    ''' </summary>
    Public Overrides Sub StartProcess()
        Try
            FielConfig = New CLS_FielTemporal_BAL(ConnectionString).GetFielInfo
            If FielConfig IsNot Nothing Then
                ' Both failures stop the run before any navigation.
                If Not DownloadCerKey(FielConfig) Then Throw New Exception("No se pudo obtener archivos de la fiel")
            Else
                Throw New Exception("No se tiene configurado la fiel")
            End If
            ' IsFinished is cleared before navigating so the wait below observes this run and not
            ' a previous one.
            ProgressChanged("Redirigiendo a página principal", String.Empty)
            CLS_WebBrowser.IsFinished = False
            CurrentStep = Steps.GoToInitialPage
            ' Counts every StartProcess call on this instance, including restarts after a lost
            ' session. No shown code resets it, so the fourth call throws before it navigates.
            LoginAttempt += 1
            If LoginAttempt > 3 Then Throw New Exception("Se alcanzó el límite de intentos de inicio de sesión")
            ' The completed event for this address runs GoToInitialPage. Loads of any other
            ' address are ignored while the step is GoToInitialPage.
            HideWebBrowser.Navigate(Links.MaingPage)
            ' With TimeOut above zero the wait is bounded, and an unfinished run is reported
            ' through ProcessError. With zero it waits without a limit.
            If WaitForFinish Then
                If TimeOut > 0 Then
                    WaitToComplete(TimeOut)
                    If Not CLS_WebBrowser.IsFinished Then ProcessError("Tiempo de espera finalizado.")
                Else
                    WaitToComplete()
                End If

                If Not String.IsNullOrEmpty(ErrorMessage) Then Throw New Exception(ErrorMessage)
            End If
        Catch ex As Exception
            Throw New Exception(String.Format("StartProcess: {0}", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Step is set to GoToLoginPage before navigating, so the portal load that follows is routed by
    ''' DocumentCompleted: to the FIEL button check, to PerformPage if the portal itself loads, or
    ''' back here from the wsfed page.
    ''' </summary>
    Private Sub GoToInitialPage()
        Try
            CurrentStep = Steps.GoToLoginPage
            HideWebBrowser.Navigate(Links.PortalCFDIBase)
        Catch ex As Exception
            Throw New Exception(String.Format("GoToInitialPage: {0}", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' A FIEL button means the page is a login chooser. A script then redirects to the credential
    ''' login and the step becomes Login. With no button, the run is closed through ProcessFinished
    ''' without searching.
    ''' </summary>
    Private Sub GoToLoginPage()
        Try
            Dim ButtonFIEL = HideWebBrowser.Document.GetElementById(Controls.InitialPage.FIELButton)
            If (ButtonFIEL IsNot Nothing) Then
                ProgressChanged("Redirigiendo a inicio de sesión", String.Empty)
                CurrentStep = Steps.Login
                ' The step is set before the script runs, so the login page's completed event is
                ' handled as Login.
                AppendScript("goToLoginPage", "$(location).attr('href', '/nidp/app/login?id=SATx509Custom&sid=0&option=credential&sid=0')")
                ' InvokeScript can only call the function after AppendScript has added it to the
                ' head.
                HideWebBrowser.Document.InvokeScript("goToLoginPage")
            Else
                ProcessFinished()
            End If

        Catch ex As Exception
            Throw New Exception(String.Format("GoToLoginPage: {0}", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' EFirmaLogin is expected to complete the login on the current page. PerformPage then
    ''' navigates to the search page straight away, with no wait for a separate load.
    ''' </summary>
    Private Sub PerformLoginByFiel()
        Try
            ProgressChanged("Iniciando por eFirma.", String.Empty)
            EFirmaLogin()
            PerformPage()
        Catch ex As Exception
            Throw New Exception(String.Format("PerformLoginByFiel: {0}", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Picks the search page from CurrentProcess and the mode from UUIDS. For example,
    ''' CanceledInvoicesReceived with UUIDS holding three entries sets OnGetUUIDReceived and loads
    ''' the received page. With an empty or null list it sets OnGetCanceledInvoicesReceived instead.
    ''' </summary>
    Private Sub PerformPage()
        Try
            Select Case CurrentProcess
                Case Process.CanceledInvoicesIssued
                    If UUIDS IsNot Nothing AndAlso UUIDS.Count > 0 Then
                        ProgressChanged("Redirigiendo a UUID", String.Empty)
                        CurrentStep = Steps.OnGetUUIDIssued
                        HideWebBrowser.Navigate(Links.FacturasEmitidasPage)
                    Else
                        ProgressChanged("Redirigiendo a Emitidos", String.Empty)
                        CurrentStep = Steps.OnGetCanceledInvoicesIssued
                        HideWebBrowser.Navigate(Links.FacturasEmitidasPage)
                    End If

                Case Process.CanceledInvoicesReceived
                    If UUIDS IsNot Nothing AndAlso UUIDS.Count > 0 Then
                        ProgressChanged("Redirigiendo a UUID", String.Empty)
                        CurrentStep = Steps.OnGetUUIDReceived
                        HideWebBrowser.Navigate(Links.FacturasRecibidasPage)
                    Else
                        ProgressChanged("Redirigiendo a Recibidos", String.Empty)
                        CurrentStep = Steps.OnGetCanceledInvoicesReceived
                        HideWebBrowser.Navigate(Links.FacturasRecibidasPage)
                    End If
            End Select
        Catch ex As Exception
            Throw New Exception(String.Format("PerformPage: {0}", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Issued search by date ranges. The portal accepts at most 365 days per query and shows a
    ''' limit notice when a query returns too many rows. The loop therefore halves the head range
    ''' until it fits and the notice is gone, downloads the rows, drops the head boundary and moves
    ''' to the next pair. Example: 2020-01-01 to 2021-03-01 spans 425 days, so 2020-07-31 12:00 is
    ''' inserted and the first pair, 212.5 days long, is searched first.
    ''' </summary>
    Private Sub PeformGetCanceledInvoicesIssued()
        Try
            ' dtFiles is reset on every arrival at this page, including after a restart.
            CreateTableFiles()
            Dim RadioFechaEmision = HideWebBrowser.Document.GetElementById(Controls.FacturasEmitidas.FechaEmisionRadioInput)
            If RadioFechaEmision Is Nothing Then
                CurrentStep = Steps.Logout
                HideWebBrowser.Navigate(Links.LogoutPage)
            End If
            ' Switches the form to date-range mode. The pause gives the page time to show the date
            ' fields before they are filled.
            RadioFechaEmision.InvokeMember("Click")
            Wait(3)
            'Script en el que se eliminaran todas las filas con resultados en caso de que aparezcan despues de hacer una busqueda con exito
            AppendScript("clearTable", "$('#ctl00_MainContent_tblResult tbody tr').each(function(){this.parentNode.removeChild(this);});")
            'Formar rangos de fecha por si excede los 365 del SAT
            DateList = New List(Of DateTime) From {InitialDate, EndDate}
            ' Each pass either splits the head pair, leaving it to be retried, or consumes one
            ' boundary. The loop ends only when a single date remains.
            Do
                ProgressChanged("Obtieniendo acuses", "Verificando rango de fecha")
                If DateList.Count = 1 Then Exit Do
                ' Consecutive boundaries share their end points, so the end of one query is the
                ' start of the next.
                Dim DateFrom = DateList(0)
                Dim DateTo = DateList(1)
                ' TotalDays is fractional, so 365.5 days also counts as too long and is split.
                Dim TotalDAys = DateTo.Subtract(DateFrom).TotalDays
                If TotalDAys > 365 Then
                    AddRangeDate()
                Else
                    'Establecer Fecha Inicial
                    'Fecha
                    HideWebBrowser.Document.GetElementById(Controls.FacturasEmitidas.FechaInicial.FechaInput)?.SetAttribute("value", DateFrom.ToString("dd/MM/yyyy"))
                    'Hora
                    HideWebBrowser.Document.GetElementById(Controls.FacturasEmitidas.FechaInicial.HoraSelect)?.Children?.Cast(Of HtmlElement).ToList?.Find(Function(o) o.OuterText.Trim() = DateFrom.Hour.ToString("D2"))?.SetAttribute("selected", "true")
                    'Minutos
                    HideWebBrowser.Document.GetElementById(Controls.FacturasEmitidas.FechaInicial.MinutoSelect)?.Children?.Cast(Of HtmlElement).ToList?.Find(Function(o) o.OuterText.Trim() = DateFrom.Minute.ToString("D2"))?.SetAttribute("selected", "true")
                    'Segundo
                    HideWebBrowser.Document.GetElementById(Controls.FacturasEmitidas.FechaInicial.SegundoSelect)?.Children?.Cast(Of HtmlElement).ToList?.Find(Function(o) o.OuterText.Trim() = DateFrom.Second.ToString("D2"))?.SetAttribute("selected", "true")
                    'Establecer Fecha Final
                    'Fecha
                    HideWebBrowser.Document.GetElementById(Controls.FacturasEmitidas.FechaFinal.FechaInput)?.SetAttribute("value", DateTo.ToString("dd/MM/yyyy"))
                    'Hora
                    HideWebBrowser.Document.GetElementById(Controls.FacturasEmitidas.FechaFinal.HoraSelect)?.Children?.Cast(Of HtmlElement).ToList?.Find(Function(o) o.OuterText.Trim() = DateTo.Hour.ToString("D2"))?.SetAttribute("selected", "true")
                    'Minutos
                    HideWebBrowser.Document.GetElementById(Controls.FacturasEmitidas.FechaFinal.MinutoSelect)?.Children?.Cast(Of HtmlElement).ToList?.Find(Function(o) o.OuterText.Trim() = DateTo.Minute.ToString("D2"))?.SetAttribute("selected", "true")
                    'Segundo
                    HideWebBrowser.Document.GetElementById(Controls.FacturasEmitidas.FechaFinal.SegundoSelect)?.Children?.Cast(Of HtmlElement).ToList?.Find(Function(o) o.OuterText.Trim() = DateTo.Second.ToString("D2"))?.SetAttribute("selected", "true")
                    ' Status option is chosen by position, the second option of the select, not by
                    ' its text.
                    HideWebBrowser.Document.GetElementById(Controls.FacturasEmitidas.EstatusComprobanteSelect)?.Children?(1)?.SetAttribute("selected", "true")

                    'Se manda a eliminar las filas anteriores
                    HideWebBrowser.Document.InvokeScript("clearTable")
                    ' Short pause so the row removal takes effect before the search is clicked.
                    ' The wait below can then tell the new result rows from the old ones.
                    Wait(1)
                    'Buscar CFDI
                    HideWebBrowser.Document.GetElementById(Controls.FacturasEmitidas.BuscarButton)?.InvokeMember("Click")
                    'Esperar a que la tabla se actualice sea con una busqueda exitosa o infructuosa
                    Dim TableResult As HtmlElement = HideWebBrowser.Document.GetElementById(Controls.FacturasEmitidas.ResultadosCFDITable)?.GetElementsByTagName("tbody")?(0)
                    ' Looks at the tbody as it was before the search response arrives and waits up
                    ' to 20 for it to load.
                    WaitForLoad(TableResult, 20)
                    Wait(2)
                    'Comprobar si existe una leyenda indicando que excedio el limite de archivos
                    Dim strLimitErrorMessage = HideWebBrowser.Document.GetElementById(Controls.FacturasEmitidas.LimitLabel)?.InnerText?.Trim
                    ' Any text in the limit panel means the query was cut off. The same start is
                    ' retried with a range half as long, and nothing is downloaded for the longer
                    ' range.
                    If (Not String.IsNullOrEmpty(strLimitErrorMessage)) Then
                        ProgressChanged("Obtieniendo acuses", "Cambiando rango de fecha")
                        AddRangeDate()
                    Else
                        'Aqui descargar los archivos
                        DownloadInvoicesFiles()
                        ' Drops the start boundary just searched, so the old end becomes the next
                        ' start.
                        DateList.RemoveAt(0)
                    End If
                End If
            Loop
            ' Reached only after every range is done. The logout page load then ends the run in
            ' DocumentCompleted.
            CurrentStep = Steps.Logout
            HideWebBrowser.Navigate(Links.LogoutPage)
        Catch ex As Exception
            ' A browser address other than the search page is taken as a lost session. The whole
            ' flow restarts through StartProcess, which is bounded by its attempt counter. On the
            ' expected page the error is rethrown.
            Dim urlPage As String = IIf(CurrentStep = Steps.OnGetCanceledInvoicesIssued, Links.FacturasEmitidasPage, Links.FacturasRecibidasPage)
            If (HideWebBrowser.Url.AbsoluteUri <> urlPage) Then
                StartProcess()
            Else
                Throw New Exception(String.Format("PeformGetCanceledInvoicesIssued: {0}", ex.Message))
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Received search. The portal queries one day at a time, so the date range becomes a queue of
    ''' whole-day slots. A slot whose results hit the limit is split into two time windows of the
    ''' same day. The structure mirrors the issued search: fill the form, clear old rows, search,
    ''' wait, then split or download.
    ''' </summary>
    Private Sub PerformGetCanceledInvoicesReceived()
        Try
            CreateTableFiles()
            ' The id constant comes from the issued set, but it holds the same string as the
            ' received one, so the same element is found.
            Dim RadioFechaEmision = HideWebBrowser.Document.GetElementById(Controls.FacturasEmitidas.FechaEmisionRadioInput)
            If RadioFechaEmision Is Nothing Then
                CurrentStep = Steps.Logout
                HideWebBrowser.Navigate(Links.LogoutPage)
            End If
            RadioFechaEmision.InvokeMember("Click")
            Wait(3)
            'Se obtienen los rangos de fechas con sus respectivas horas
            'El segundo y tercer elemento en la tupla representan: Hora inicial y Hora final con segundos como valores
            GetDateRange()
            'Se crea la funcion para eliminar las filas agregadas
            AppendScript("clearTable", "$('#ctl00_MainContent_tblResult tbody tr').each(function(){this.parentNode.removeChild(this);});")
            Do
                ProgressChanged("Obtieniendo acuses", "Verificando rango de fecha")
                'Se detiene cuando en la lista no hay dias por descargar
                If DateTupleList.Count = 0 Then Exit Do
                ' Item1 supplies the day. Item2 and Item3 are offsets in seconds added to it
                ' below.
                Dim SelectedDate = DateTupleList(0).Item1
                'Realiza los pasos para establecer el mes y dia en el calendario
                'Año
                HideWebBrowser.Document.GetElementById(Controls.FacturasRecibidas.AnioSelect)?.Children?.Cast(Of HtmlElement).ToList?.Find(Function(o) o.OuterText.Trim() = SelectedDate.Year.ToString())?.SetAttribute("selected", "true")

                'Mes
                HideWebBrowser.Document.GetElementById(Controls.FacturasRecibidas.MesSelect)?.Children?.Cast(Of HtmlElement).ToList?.Find(Function(o) o.OuterText.Trim() = SelectedDate.Month.ToString("D2"))?.SetAttribute("selected", "true")
                'Se dispara el evento onchange del select de dias
                HideWebBrowser.Document.GetElementById(Controls.FacturasRecibidas.DiaSelect)?.RaiseEvent("onchange")
                ' The pause lets the day list refresh after the change event before a day is
                ' matched.
                Wait(2) 'Wait to avoid error catch it on PerformGetCanceledInvoicesIssued
                'Día
                HideWebBrowser.Document.GetElementById(Controls.FacturasRecibidas.DiaSelect)?.Children?.Cast(Of HtmlElement).ToList?.Find(Function(o) o.InnerHtml.Trim() = SelectedDate.Day.ToString("D2"))?.SetAttribute("selected", "true")
                'Horas Inicio
                Dim FirstSeconds As Integer = DateTupleList(0).Item2
                ' Example: a midnight day with Item2 = 43200 gives 12:00:00, so hour 12, minute 00
                ' and second 00 are selected.
                Dim FromDate = SelectedDate.AddSeconds(FirstSeconds)
                'Hora
                HideWebBrowser.Document.GetElementById(Controls.FacturasRecibidas.HoraInicial.HoraSelect)?.Children?.Cast(Of HtmlElement).ToList?.Find(Function(o) o.OuterText.Trim() = FromDate.Hour.ToString("D2"))?.SetAttribute("selected", "true")
                'Minutos
                HideWebBrowser.Document.GetElementById(Controls.FacturasRecibidas.HoraInicial.MinutoSelect)?.Children?.Cast(Of HtmlElement).ToList?.Find(Function(o) o.OuterText.Trim() = FromDate.Minute.ToString("D2"))?.SetAttribute("selected", "true")
                'Segundo
                HideWebBrowser.Document.GetElementById(Controls.FacturasRecibidas.HoraInicial.SegundoSelect)?.Children?.Cast(Of HtmlElement).ToList?.Find(Function(o) o.OuterText.Trim() = FromDate.Second.ToString("D2"))?.SetAttribute("selected", "true")
                'Horas Fin
                Dim SecondsSeconds As Integer = DateTupleList(0).Item3
                ' With Item3 = 86399 the end time is 23:59:59 on the same day.
                Dim ToDate = SelectedDate.AddSeconds(SecondsSeconds)
                'Hora
                HideWebBrowser.Document.GetElementById(Controls.FacturasRecibidas.HoraFinal.HoraSelect)?.Children?.Cast(Of HtmlElement).ToList?.Find(Function(o) o.OuterText.Trim() = ToDate.Hour.ToString("D2"))?.SetAttribute("selected", "true")
                'Minutos
                HideWebBrowser.Document.GetElementById(Controls.FacturasRecibidas.HoraFinal.MinutoSelect)?.Children?.Cast(Of HtmlElement).ToList?.Find(Function(o) o.OuterText.Trim() = ToDate.Minute.ToString("D2"))?.SetAttribute("selected", "true")
                'Segundo
                HideWebBrowser.Document.GetElementById(Controls.FacturasRecibidas.HoraFinal.SegundoSelect)?.Children?.Cast(Of HtmlElement).ToList?.Find(Function(o) o.OuterText.Trim() = ToDate.Second.ToString("D2"))?.SetAttribute("selected", "true")
                'Seleccionar estatus de la factura
                HideWebBrowser.Document.GetElementById(Controls.FacturasRecibidas.EstatusComprobanteSelect)?.Children?(1)?.SetAttribute("selected", "true")
                'Se manda a eliminar las filas anteriores
                HideWebBrowser.Document.InvokeScript("clearTable")
                Wait(1)
                'Buscar CFDI
                HideWebBrowser.Document.GetElementById(Controls.FacturasRecibidas.BuscarButton).InvokeMember("Click")
                'Esperar a que la tabla se actualice sea con una busqueda exitosa o infructuosa
                Dim TableResult As HtmlElement = HideWebBrowser.Document.GetElementById(Controls.FacturasRecibidas.ResultadosCFDITable)?.GetElementsByTagName("tbody")?(0)
                ' Waits on the pre-search tbody with a limit of 10, shorter than the 20 used by
                ' the issued search.
                WaitForLoad(TableResult, 10)
                Wait(2)
                'Comprobar si existe una leyenda indicando que excedio el limite de archivos
                Dim strLimitErrorMessage = HideWebBrowser.Document.GetElementById(Controls.FacturasRecibidas.LimitLabel)?.InnerText?.Trim
                If (Not String.IsNullOrEmpty(strLimitErrorMessage)) Then
                    ProgressChanged("Obtieniendo acuses", "Cambiando rango de fecha")
                    ' The head slot is replaced by its first half and the second half is queued
                    ' right after it, so the same day is searched again with a narrower window.
                    AddTupleRangeDate()
                Else
                    'Aqui descargar los archivos
                    DownloadInvoicesFiles()
                    ' The slot is removed only after its rows are downloaded.
                    DateTupleList.RemoveAt(0)
                End If
            Loop
            CurrentStep = Steps.Logout
            HideWebBrowser.Navigate(Links.LogoutPage)
        Catch ex As Exception
            ' When CurrentStep is OnGetCanceledInvoicesIssued the expected address is the issued
            ' page. Any other step, including this one, compares against the received page.
            Dim urlPage As String = IIf(CurrentStep = Steps.OnGetCanceledInvoicesIssued, Links.FacturasEmitidasPage, Links.FacturasRecibidasPage)
            If (HideWebBrowser.Url.AbsoluteUri <> urlPage) Then
                StartProcess()
            Else
                Throw New Exception(String.Format("PerformGetCanceledInvoicesReceived: {0}", ex.Message))
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Bisects only the head pair by inserting its midpoint at index 1. The old end moves to index
    ''' 2 and becomes the start of the following range. Example: 2020-01-01 00:00 to 2020-01-03
    ''' 00:00 is 172800 seconds, so 2020-01-02 00:00 is inserted. The list needs at least two items,
    ''' or the index read fails and is rethrown.
    ''' </summary>
    Private Sub AddRangeDate()
        Try
            Dim firstDate = DateList(0)
            Dim LastDate = DateList(1)
            Dim Difference = LastDate.Subtract(firstDate)
            Dim seconds = Difference.TotalSeconds
            ' Halving TotalSeconds can leave a fractional second on odd spans. AddSeconds accepts
            ' the Double.
            Dim middleDate = firstDate.AddSeconds(seconds / 2)
            DateList.Insert(1, middleDate)
        Catch ex As Exception
            Throw New Exception(String.Format("AddRangeDate: {0}", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Splits the head slot in two when the portal reports too many results. A slot starting at 0
    ''' is cut at half its end: (d, 0, 86399) becomes (d, 0, 43200) and (d, 43200, 86399), since
    ''' CInt rounds 43199.5 to the even 43200. A slot starting later is cut at start plus half of
    ''' its span: (d, 43200, 86399) becomes (d, 43200, 64800) and (d, 64800, 86399). The first half
    ''' replaces the head, so it is searched next.
    ''' </summary>
    Private Sub AddTupleRangeDate()
        Try
            Dim TupleDate = DateTupleList(0)
            Dim DateReference = TupleDate.Item1
            ' A slot starting at 0 is halved directly on its end value. A later slot is halved on
            ' its span and offset by its start.
            If TupleDate.Item2 = 0 Then
                Dim HalfSeconds = CInt(TupleDate.Item3 / 2)
                Dim LastSeconds = TupleDate.Item3
                DateTupleList(0) = Tuple.Create(Of DateTime, Integer, Integer)(DateReference, 0, HalfSeconds)
                DateTupleList.Insert(1, Tuple.Create(Of DateTime, Integer, Integer)(DateReference, HalfSeconds, LastSeconds))
            Else
                Dim HalfSeconds = CInt((TupleDate.Item3 - TupleDate.Item2) / 2)
                Dim StartSeconds = TupleDate.Item2
                Dim LastSeconds = TupleDate.Item3
                DateTupleList(0) = Tuple.Create(Of DateTime, Integer, Integer)(DateReference, StartSeconds, StartSeconds + HalfSeconds)
                DateTupleList.Insert(1, Tuple.Create(Of DateTime, Integer, Integer)(DateReference, StartSeconds + HalfSeconds, LastSeconds))
            End If
        Catch ex As Exception
            Throw New Exception(String.Format("AddTupleRangeDate: {0}", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Builds one slot per day, starting at InitialDate and stepping one day while the date is
    ''' still before EndDate. EndDate's own day is therefore not queued. Example: 2020-03-01 00:00
    ''' to 2020-03-03 00:00 yields 03-01 and 03-02. With InitialDate at or after EndDate the queue
    ''' is empty and the received loop exits at once.
    ''' </summary>
    Private Sub GetDateRange()
        Try
            Dim TmpDate = InitialDate
            DateTupleList = New List(Of Tuple(Of DateTime, Integer, Integer))
            While (TmpDate < EndDate)
                ' 0 to 86399 seconds covers 00:00:00 to 23:59:59 when Item1 is at midnight. Item1
                ' keeps InitialDate's time of day, so any other start time is carried into every
                ' slot.
                DateTupleList.Add(Tuple.Create(Of DateTime, Integer, Integer)(TmpDate, 0, 86399))
                TmpDate = TmpDate.AddDays(1)
            End While
        Catch ex As Exception
            Throw New Exception(String.Format("GetDateRange: {0}", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Reads the result table of the current page, whose id is shared by the issued and received
    ''' pages. For each row it downloads the two receipt PDFs to a temp folder, saves or updates the
    ''' cancellation record, attaches the PDFs and clears the temp files. Column positions follow
    ''' the portal table: 1 UUID, 2 issuer RFC, 3 issuer name, 4 receiver RFC, 5 receiver name, 6
    ''' emission date, 9 total, 10 type, 13 cancellation text, 14 cancellation date.
    ''' </summary>
    Private Sub DownloadInvoicesFiles()
        Try
            Dim TableResult As HtmlElement = HideWebBrowser.Document.GetElementById(Controls.FacturasRecibidas.ResultadosCFDITable)?.GetElementsByTagName("tbody")?(0)
            ' An empty or missing tbody means no results, so nothing is saved.
            If TableResult Is Nothing OrElse Not TableResult.Children.Count > 0 Then Exit Sub
            If String.IsNullOrWhiteSpace(DownloadPath) Then DownloadPath = String.Format("{0}\\Temp", System.Environment.CurrentDirectory)
            Dim TempFolder = String.Format("{0}\\Temp", System.Environment.CurrentDirectory)
            If Not Directory.Exists(DownloadPath) Then Directory.CreateDirectory(DownloadPath)
            ' Downloads always land in Temp under the current directory, whatever DownloadPath is.
            ' DownloadPath only receives files that are kept.
            If Not Directory.Exists(TempFolder) Then Directory.CreateDirectory(TempFolder)
            Dim FacturasBAL = New CLS_FacturasCancelacion_BAL
            Dim CancellationBAL = New CLS_CFDIMotivoCancelacionBAL
            ' Motive catalogue is read once per call and reused for every row.
            Dim CancellationMotives As DataTable = CancellationBAL.GetSimpleHelpTable()
            For i = 0 To TableResult.Children.Count - 1
                ' A row whose first cell reads "Acciones" is a header row and carries no invoice.
                If TableResult.Children(i)?.Children(0)?.InnerText?.Trim = "Acciones" Then Continue For
                Dim UUID As String = TableResult.Children(i)?.Children(1)?.InnerText?.Trim
                ' An existing record whose final receipt name is already stored is skipped
                ' entirely, so repeated runs only fill in what is missing.
                Dim FacturaCancelacion = FacturasBAL.GetCancelacionInfo(UUID)
                If FacturaCancelacion IsNot Nothing Then
                    If Not String.IsNullOrWhiteSpace(FacturaCancelacion.AcuseCancelacionFinal) Then Continue For
                End If
                ProgressChanged("Obtieniendo acuses", String.Format("Descargando acuses de {0}", UUID))
                ' The final-status receipt is fetched from the first link in the row's nested
                ' cell. The request receipt is fetched from the second link.
                Dim FilePathAceptacionFinal = String.Format("{0}\\AcuseEstatusFinal_{1}.pdf", TempFolder, UUID)
                ' A file already in Temp, for example from an interrupted run, is reused instead
                ' of downloaded again.
                If Not File.Exists(FilePathAceptacionFinal) Then
                    ' The link sits inside the script of a nested cell element. The text between
                    ' the page name and the closing quote is cut out first only to test that a
                    ' link exists. The address actually used is the first quoted token of the
                    ' element's markup.
                    Dim AceptacionURL As String = TableResult.Children(i)?.Children(0)?.Children(0)?.Children(0)?.Children(0)?.Children(0)?.Children(1)?.InnerHtml?.Trim
                    Dim startAuscessIndex = AceptacionURL.IndexOf("AcuseSolicitudCancelacion.aspx")
                    Dim EndAuscessIndex = AceptacionURL.IndexOf("';")
                    ' Without the page name or the quote after it no link is there yet: the address
                    ' stays empty and this receipt is left for a later run.
                    AceptacionURL = If(startAuscessIndex >= 0 AndAlso EndAuscessIndex > startAuscessIndex, String.Format("{0}/{1}", Links.PortalCFDIBase, AceptacionURL.Substring(startAuscessIndex, EndAuscessIndex - startAuscessIndex)), String.Empty)
                    If Not String.IsNullOrEmpty(AceptacionURL) AndAlso AceptacionURL <> "&nbsp;" Then
                        AceptacionURL = TableResult.Children(i)?.Children(0)?.Children(0)?.Children(0)?.Children(0)?.Children(0)?.Children(1)?.Children(0)?.OuterHtml?.Trim
                        ' The Regex takes the first single-quoted token with no spaces or quotes.
                        ' PortalCFDIBase ends with a slash, so the token is appended directly.
                        Dim asUrl = String.Format("{0}{1}", Links.PortalCFDIBase, Regex.Match(AceptacionURL, "'([^' ]+)'").Groups(1).Value)
                        DownloadFile(FilePathAceptacionFinal, asUrl)
                    End If
                End If
                Dim FilePathAceptacion = String.Format("{0}\\AcuseSolicitudCancelacion_{1}.pdf", TempFolder, UUID)
                If Not File.Exists(FilePathAceptacion) Then
                    ' Unlike the first link, this block requires only the "'," marker before
                    ' building the address.
                    Dim CancelacionURL As String = TableResult.Children(i)?.Children(0)?.Children(0)?.Children(0)?.Children(0)?.Children(0)?.Children(2)?.InnerHtml.Trim
                    Dim startCanceledIndex = CancelacionURL.IndexOf("AcuseCancelacion.aspx?")
                    Dim EndCanceledIndex = CancelacionURL.IndexOf("',")
                    If EndCanceledIndex >= 0 Then
                        CancelacionURL = String.Format("{0}/{1}", Links.PortalCFDIBase, CancelacionURL.Substring(startCanceledIndex, EndCanceledIndex - startCanceledIndex))
                        If Not String.IsNullOrEmpty(CancelacionURL) AndAlso CancelacionURL <> "&nbsp;" Then
                            CancelacionURL = TableResult.Children(i)?.Children(0)?.Children(0)?.Children(0)?.Children(0)?.Children(0)?.Children(2)?.Children(0)?.OuterHtml?.Trim
                            Dim asUrl = String.Format("{0}{1}", Links.PortalCFDIBase, Regex.Match(CancelacionURL, "'([^' ]+)'").Groups(1).Value)
                            DownloadFile(FilePathAceptacion, asUrl)
                        End If
                    End If
                End If
                ' A new record is built from fixed column positions and stamped as cancelled. Tipo
                ' follows CurrentProcess, so UUID searches on the received page save as Recibidos
                ' only when CurrentProcess says so.
                If FacturaCancelacion Is Nothing Then
                    FacturaCancelacion = New CLS_FacturasCancelacion_Info
                    With FacturaCancelacion
                        .Tipo = IIf(CurrentProcess = Process.CanceledInvoicesIssued, CLS_FacturasCancelacion_Info.eTipoCancelacion.Emitidos, CLS_FacturasCancelacion_Info.eTipoCancelacion.Recibidos)
                        .UUID = UUID
                        .EstatusCancelacion = CLS_ComprobanteInfo.eEstatusCancelacion.Cancelado
                        .RFCReceptor = TableResult.Children(i)?.Children(4)?.InnerText
                        .RFCEmisor = TableResult.Children(i)?.Children(2)?.InnerText
                        ' Convert.ToDateTime parses with the current culture. Text it cannot parse
                        ' throws, and that error ends this call.
                        .FechaEmision = Convert.ToDateTime(TableResult.Children(i)?.Children(6)?.InnerText)
                        .FechaCancelacion = Convert.ToDateTime(TableResult.Children(i)?.Children(14)?.InnerText)
                        .Estatus = "Cancelado"
                        .EmisorRazonSocial = TableResult.Children(i)?.Children(3)?.InnerText
                        .ReceptorRazonSocial = TableResult.Children(i)?.Children(5)?.InnerText
                        .TipoComprobante = TableResult.Children(i)?.Children(10)?.InnerText
                        ' Records the initials of the signed-in application user as the one who
                        ' set the status.
                        .UsuarioEstatus = [GLOBAL].gUsuario.Iniciales
                        .MotivoCancelacion = TableResult.Children(i)?.Children(13)?.InnerText
                        ' The motive and substitute-folio columns exist only on some rows. The
                        ' count checks keep rows without them from failing.
                        If TableResult.Children(i)?.Children.Count > 15 Then .MotivoSAT = GetMotiveKeyFromDescription(TableResult.Children(i)?.Children(15)?.InnerText, CancellationMotives)
                        If TableResult.Children(i)?.Children.Count > 16 Then .FolioSustitucion = TableResult.Children(i)?.Children(16)?.InnerText
                        ' The dollar sign is removed before conversion, so "$1,234.50" parses
                        ' under a culture that accepts the comma as a group separator.
                        .Total = Convert.ToDecimal(TableResult.Children(i)?.Children(9)?.InnerText?.Replace("$", ""))
                    End With
                Else
                    ' An existing record only gets its status and date refreshed when the row
                    ' shows them. The motive and folio are filled only while still empty.
                    If Not String.IsNullOrWhiteSpace(TableResult.Children(i)?.Children(13)?.InnerText) Then FacturaCancelacion.EstatusCancelacion = CLS_CancelacionCFDI.GetEnumEstatusCancelacion(Convert.ToString(TableResult.Children(i)?.Children(13)?.InnerText))
                    If Not String.IsNullOrWhiteSpace(TableResult.Children(i)?.Children(14)?.InnerText) Then FacturaCancelacion.FechaCancelacion = Convert.ToDateTime(TableResult.Children(i)?.Children(14)?.InnerText)
                    If String.IsNullOrEmpty(FacturaCancelacion.MotivoSAT) AndAlso TableResult.Children(i)?.Children.Count > 16 Then FacturaCancelacion.MotivoSAT = GetMotiveKeyFromDescription(TableResult.Children(i)?.Children(16)?.InnerText, CancellationMotives)
                    If String.IsNullOrEmpty(FacturaCancelacion.FolioSustitucion) AndAlso TableResult.Children(i)?.Children.Count > 17 Then FacturaCancelacion.FolioSustitucion = TableResult.Children(i)?.Children(17)?.InnerText
                End If
                With FacturaCancelacion
                    ' A receipt name is stored only when its PDF is now in Temp. A failed or
                    ' skipped download clears the name, and the record stays eligible for a later
                    ' run.
                    .AcuseCancelacionSolicitud = IIf(File.Exists(FilePathAceptacion), String.Format("AcuseSolicitudCancelacion_{0}.pdf", UUID), String.Empty)
                    .AcuseCancelacionFinal = IIf(File.Exists(FilePathAceptacionFinal), String.Format("AcuseEstatusFinal_{0}.pdf", UUID), String.Empty)
                End With
                ' For a new record (Id 0) Save returns the identity, which is kept so the files
                ' below can be attached to it.
                If FacturaCancelacion.Id = 0 Then FacturaCancelacion.Id = FacturasBAL.Save(FacturaCancelacion) Else FacturasBAL.Save(FacturaCancelacion)

                ' Files are attached only to a saved record. Otherwise they stay in Temp and are
                ' reused by the exists checks on the next pass.
                If FacturaCancelacion.Id > 0 Then
                    If File.Exists(FilePathAceptacion) Then
                        FacturasBAL.SaveFile(FacturaCancelacion.Id, String.Format("AcuseSolicitudCancelacion_{0}.pdf", UUID), "AcuseCancelacionSolicitud", File.ReadAllBytes(FilePathAceptacion))
                        If Not IsKeepFiles Then
                            File.Delete(FilePathAceptacion)
                        Else
                            CLS_FileAccess.MoveToDirectory(FilePathAceptacion, DownloadPath)
                        End If
                    End If
                    If File.Exists(FilePathAceptacionFinal) Then
                        FacturasBAL.SaveFile(FacturaCancelacion.Id, String.Format("AcuseEstatusFinal_{0}.pdf", UUID), "AcuseCancelacionFinal", File.ReadAllBytes(FilePathAceptacionFinal))
                        If Not IsKeepFiles Then
                            File.Delete(FilePathAceptacionFinal)
                        Else
                            CLS_FileAccess.MoveToDirectory(FilePathAceptacionFinal, DownloadPath)
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            Throw New Exception(String.Format("DownloadInvoicesFiles: {0}", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Makes page-side JavaScript callable by name. The code is wrapped in a function, added to the
    ''' document head, and then run through Document.InvokeScript. Each call appends another script
    ''' element. Declaring the same name again replaces the earlier global function.
    ''' </summary>
    Private Sub AppendScript(scriptName As String, scriptCode As String)
        Try
            Dim head As HtmlElement = HideWebBrowser.Document.GetElementsByTagName("head")(0)
            Dim scriptEl As HtmlElement = HideWebBrowser.Document.CreateElement("script")
            ' The script text must be set through the MSHTML script interface, since HtmlElement
            ' does not expose it.
            Dim element As IHTMLScriptElement = scriptEl.DomElement
            element.text = "function " & scriptName & "() { " & scriptCode & " }"
            head.AppendChild(scriptEl)
        Catch ex As Exception
            Throw New Exception(String.Format("CreateScript: {0}", ex.Message))
        End Try
    End Sub

    Private Sub DownloadFile(fileName As String, url As String)
        Try
            Using client As New WebClient
                ' The request carries the cookies of the browser's current page, so it runs inside
                ' the same portal session as the browser.
                client.Headers.Add(System.Net.HttpRequestHeader.Cookie, CLS_WebUtils.GetCookie(HideWebBrowser.Document.Url.ToString))
                Dim ArchivoBits() As Byte = client.DownloadData(url)
                ' Responses of 5000 bytes or fewer are dropped. No file is written, so the caller
                ' stores no receipt name for them.
                If ArchivoBits IsNot Nothing AndAlso ArchivoBits.Length > 5000 Then
                    CLS_FileAccess.WriteFile(fileName, ArchivoBits)
                End If
            End Using
        Catch ex As Exception
            Throw New Exception(String.Format("DownloadFile: {0}", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Central dispatcher for every page load. It filters out partial and irrelevant loads, handles
    ''' the two portal redirects, checks that the address fits the current step, and then runs that
    ''' step's handler. Errors are passed to ProcessError instead of thrown, because this runs on
    ''' the browser's event.
    ''' </summary>
    Protected Overrides Sub SATWebBrowser_DocumentCompleted(sender As Object, e As WebBrowserDocumentCompletedEventArgs)
        Try
            If HideWebBrowser.Document Is Nothing Then Exit Sub
            ' The event also fires for frames and sub-documents. Only the load whose path matches
            ' the browser's top-level address is handled.
            If HideWebBrowser.ReadyState <> WebBrowserReadyState.Complete OrElse e.Url.AbsolutePath <> TryCast(sender, WebBrowser).Url.AbsolutePath Then Exit Sub
            If CurrentStep = Steps.GoToInitialPage And Not e.Url.AbsoluteUri.Contains(Links.MaingPage) Then Exit Sub
            ' The federation page reached mid-login is answered by loading the portal again, with
            ' the step still GoToLoginPage.
            If CurrentStep = Steps.GoToLoginPage And e.Url.AbsoluteUri.Contains("https://cfdiau.sat.gob.mx/nidp/wsfed_portalCFDI.jsp") Then
                GoToInitialPage()
                Exit Sub
            End If
            ' Landing on the portal itself while expecting the login chooser means the session is
            ' already open, so the search page is loaded directly.
            If CurrentStep = Steps.GoToLoginPage And e.Url.AbsoluteUri.Contains(Links.PortalCFDIBase) Then
                PerformPage()
                Exit Sub
            End If
            ' While in a step, loads of any other address, such as redirects along the way, are
            ' ignored until the expected page arrives.
            If CurrentStep = Steps.Login And Not e.Url.AbsoluteUri.Contains(Links.LoginPageBase) Then Exit Sub
            If CurrentStep = Steps.OnGetCanceledInvoicesIssued And Not e.Url.AbsoluteUri.Contains(Links.FacturasEmitidasPage) Then Exit Sub
            If CurrentStep = Steps.OnGetCanceledInvoicesReceived And Not e.Url.AbsoluteUri.Contains(Links.FacturasRecibidasPage) Then Exit Sub
            Select Case CurrentStep
                Case Steps.GoToInitialPage : GoToInitialPage()
                Case Steps.GoToLoginPage : GoToLoginPage()
                Case Steps.Login : PerformLoginByFiel()
                Case Steps.OnGetCanceledInvoicesIssued : PeformGetCanceledInvoicesIssued()
                Case Steps.OnGetCanceledInvoicesReceived : PerformGetCanceledInvoicesReceived()
                Case Steps.OnGetUUIDIssued : PerformGetCanceledUUIDIssued()
                Case Steps.OnGetUUIDReceived : PerformGetCanceledUUIDReceived()
                ' Logout has no handler of its own. Reaching the logout page ends the run.
                Case Steps.Logout
                    ProgressChanged("Cerrando sesión", String.Empty)
                    ProcessFinished()
            End Select
        Catch ex As Exception
            ProcessError(String.Format("SATWebBrowser_DocumentCompleted: {0}", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Searches each UUID on the issued page. Found invoices are downloaded. UUIDs the issued page
    ''' does not return are collected and tried again on the received page, so a single list can mix
    ''' both kinds.
    ''' </summary>
    Private Sub PerformGetCanceledUUIDIssued()
        Try
            Dim UUIDNotFound As New List(Of String)
            While True
                If UUIDS.Count = 0 Then Exit While
                Dim UUID As String = UUIDS(0)
                If String.IsNullOrEmpty(UUID) Then
                    UUIDS.RemoveAt(0)
                    Continue While
                End If
                ProgressChanged("Obtieniendo acuses", String.Format("Verificando UUID: {0}", UUID))
                ' Waits for the UUID radio, because the page may still be reloading from the
                ' previous search.
                WaitForLoad(Controls.FacturasEmitidas.UUIDRadioInput, 30)
                'Check de radio
                HideWebBrowser.Document.GetElementById(Controls.FacturasEmitidas.UUIDRadioInput)?.InvokeMember("Click")
                'Input: TextBox UUID
                HideWebBrowser.Document.GetElementById(Controls.FacturasEmitidas.UUIDTextInput)?.SetAttribute("value", UUID)
                'Click botón de busqueda
                HideWebBrowser.Document.GetElementById(Controls.FacturasEmitidas.BuscarButton)?.InvokeMember("Click")
                Wait(5)
                'Esperar a que la tabla se actualice
                Dim TableResult As HtmlElement = HideWebBrowser.Document.GetElementById(Controls.FacturasEmitidas.ResultadosCFDITable)?.GetElementsByTagName("tbody")?(0)
                Wait(3)
                If TableResult Is Nothing Then TableResult = HideWebBrowser.Document.GetElementById(Controls.FacturasEmitidas.ResultadosCFDITable)?.GetElementsByTagName("tbody")?(0)
                WaitForLoad(TableResult, 20)
                ' Exactly two rows, the header and one result, counts as found. Any other count
                ' sends the UUID to the received-page retry.
                If TableResult.Children.Count = 2 Then 'Si hay resultados esta la fila original y la de resultados
                    'Existe
                    DownloadInvoicesFiles()
                    UUIDS.RemoveAt(0)
                Else
                    UUIDS.RemoveAt(0)
                    UUIDNotFound.Add(UUID)
                    'No existe
                End If
            End While
            If UUIDNotFound IsNot Nothing AndAlso UUIDNotFound.Count > 0 Then
                ' The list is replaced by the misses, and the received page's load continues
                ' through PerformGetCanceledUUIDReceived.
                UUIDS = UUIDNotFound
                CurrentStep = Steps.OnGetUUIDReceived
                HideWebBrowser.Navigate(Links.FacturasRecibidasPage)
            Else
                CurrentStep = Steps.Logout
                HideWebBrowser.Navigate(Links.LogoutPage)
            End If
        Catch ex As Exception
            Throw New Exception(String.Format("PerformGetCanceledUUIDIssued: {0}", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Searches each remaining UUID on the received page. UUIDs not found here are dropped without
    ''' being reported. Emptying the list starts the logout inside the loop, and the next check then
    ''' exits.
    ''' </summary>
    Private Sub PerformGetCanceledUUIDReceived()
        Try
            While True
                If UUIDS.Count = 0 Then Exit While
                Dim UUID As String = UUIDS(0)
                If String.IsNullOrEmpty(UUID) Then
                    UUIDS.RemoveAt(0)
                    Continue While
                End If
                ProgressChanged("Obtieniendo acuses", UUID)
                WaitForLoad(Controls.FacturasRecibidas.UUIDRadioInput, 30)
                'Check de radio
                HideWebBrowser.Document.GetElementById(Controls.FacturasRecibidas.UUIDRadioInput)?.InvokeMember("Click")
                'Input: TextBox UUID
                HideWebBrowser.Document.GetElementById(Controls.FacturasRecibidas.UUIDTextInput)?.SetAttribute("value", UUID)
                'Click botón de busqueda
                HideWebBrowser.Document.GetElementById(Controls.FacturasRecibidas.BuscarButton)?.InvokeMember("Click")
                Wait(5)
                'Esperar a que la tabla se actualice
                Dim TableResult As HtmlElement = HideWebBrowser.Document.GetElementById(Controls.FacturasRecibidas.ResultadosCFDITable)?.GetElementsByTagName("tbody")?(0)
                Wait(3)
                If TableResult Is Nothing Then TableResult = HideWebBrowser.Document.GetElementById(Controls.FacturasRecibidas.ResultadosCFDITable)?.GetElementsByTagName("tbody")?(0)
                WaitForLoad(TableResult, 20)
                ' Same two-row rule as the issued UUID search.
                If TableResult.Children.Count = 2 Then 'Si hay resultados esta la fila original y la de resultados
                    'Existe
                    DownloadInvoicesFiles()
                End If
                UUIDS.RemoveAt(0)
                ' Logout is started as soon as the last UUID is consumed.
                If UUIDS.Count = 0 Then
                    CurrentStep = Steps.Logout
                    HideWebBrowser.Navigate(Links.LogoutPage)
                End If
            End While
        Catch ex As Exception
            Throw New Exception(String.Format("PerformGetCanceledUUIDReceived: {0}", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Maps a motive description shown by the portal to its key in the catalogue. Matching is
    ''' case-insensitive and ignores surrounding spaces, so " abc " matches a row whose Descripcion
    ''' is "ABC". The first match wins. A blank description, or one with no match, returns an empty
    ''' string.
    ''' </summary>
    Private Function GetMotiveKeyFromDescription(Description As String, CancellationMotives As DataTable) As String
        Dim KeyMotive As String = String.Empty
        Try
            If Not String.IsNullOrWhiteSpace(Description) Then
                For j = 0 To CancellationMotives.Rows.Count - 1
                    If CancellationMotives.Rows(j)("Descripcion").ToString().ToUpper().Trim() = Description.ToUpper().Trim() Then
                        ' Clave is assigned from an Object and converted to String implicitly.
                        KeyMotive = CancellationMotives.Rows(j)("Clave")
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            Throw New Exception(String.Format("GetMotiveKeyFromDescription: {0}", ex.Message))
        End Try
        Return KeyMotive
    End Function
End Class
End Namespace
