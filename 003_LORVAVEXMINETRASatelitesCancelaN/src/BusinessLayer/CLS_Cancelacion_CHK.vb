' Installs and checks the CancelaNet module's database objects, menus and ribbon through overrides
' of CLS_AssemblyStructure. ExecuteAssemblyBookStructure opens a CLS_CHKConnections and publishes
' it on SqlHelper. It then runs the base routine and a fixed sequence of table, catalog, series,
' template, stored procedure, menu and ribbon steps, committing only after all of them succeed and
' rolling back on an exception. GetDefaultBookStruct returns the book structures this module
' declares. The menu and ribbon helpers look up existing entries by name first and create only
' what is missing, so repeated runs reuse rows written earlier.
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Reflection
Imports System.Windows.Forms
Imports System.IO
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Estuder.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects
Imports LORVAVEX.PROCNASA.BusinessLayer
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.Clases
Imports LORVAVEX.MINETRA.Satelites.CancelaNET.Business
Imports LORVAVEX.MINETRA.Satelites.CancelaNET.Entities
Imports LORVAVEX.MINETRA.Satelites.Facturak
Imports LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Facturak.Business
Imports LORVAVEX.MINETRA.Satelites.CancelaNET.DataLayer
Imports LORVAVEX.MINETRA.Satelites.CancelaNET.My.Resources
Imports LORVAVEX.PROCNASA.GLOBAL
Namespace BusinessLayer
Public Class CLS_Cancelacion_CHK
	Inherits CLS_AssemblyStructure


	''' <summary>
	''' Used as the ProgramCode of every menu and ribbon row and as the owner name of each book
	''' structure, so changing it stops the name lookups from matching rows written under the old
	''' value.
	''' </summary>
	Private Const m_AssemblyName As String = "CancelaNet"
    Private Const AssemblyDescription As String = "Módulo Integral de Cancelacón de Facturas Electrónicas."
    Private Const DefaultApplicationExe As String = "CancelaNET.exe"

    Public ApplicationPath As String = String.Empty

    ''' <summary>
    ''' Returns the base routine's result when the connection object has at least one property set,
    ''' and 0 when every property is still Nothing after StartConnectionsAndTransactions, in which
    ''' case no setup step runs and nothing is committed.
    ''' </summary>
    Public Overrides Function ExecuteAssemblyBookStructure() As Integer
        Dim CHKEbook As PROCNASA.Clases.CLS_CHKConnections

        Try
            CHKEbook = New PROCNASA.Clases.CLS_CHKConnections

            CHKEbook.StartConnectionsAndTransactions()


            ' Reflection over all public properties: the block runs if any one of them holds a
            ' value, and is skipped only when every property is Nothing.
            If Not CHKEbook.GetType().GetProperties().All(Function(p) p.GetValue(CHKEbook) Is Nothing) Then

                ' The connections are placed on SqlHelper before the base routine and every later
                ' step run, and they are committed once at the end.
                SqlHelper.CHKConnections = CHKEbook
                Dim i = MyBase.ExecuteAssemblyBookStructure
                'Llamar a los métodos para crear o alterar tablas

                Dim blCertificado As New CLS_CertificadoBAL
                ' An existing book only has its fields checked, and a missing one is created; the
                ' certificate table is altered in both cases.
                If blCertificado.CheckIfBookExists Then
                    blCertificado.CheckFields()
                Else
                    blCertificado.CreateBook()
                End If
                blCertificado.AlterTableCertificateTable()

                Dim blGuardados As New CLS_GeneralConfigBAL
                blGuardados.VerifyGuardataSetup()

                ' verificar que exista si no crear los datos default de los parámetros de configuración para el PAC
                CLS_ConfiguracionPacBAL.DefaultValue()


                Dim tiposCFD As New CLS_TipoComprobanteBAL
                tiposCFD.AlterTableFieldReport()

                'llamar al método que verifica si ya existen los tiposde comprobante default y sino Los graba.
                tiposCFD.VerifyDefaultCFDTypes()

                Dim blFoliosControl = New CLS_FoliosControlBAL
                blFoliosControl.SetFoliosControl()

                'Crear serie de cancelación "CA" y cancelación external "CAE"
                CLS_CancelacionCFDI.VerifySeriesCancelacionRecibidas()

                'Crear templates de corres para el envío de CFDI
                CLS_CancelacionCFDI.VerifyMailTemplate()

                'Crear Stored Procedure de Cancelaciones Pendientes y el reporte
                If CONFIG.LicenseSerial = "CLTE-DEMO-XXX0-0000" Then
                    ' Both branches do the same two things: they create the pending-cancellations
                    ' stored procedure and then get or create its report.
                    Dim brcancelacion As New CLS_Cancelacion_DAL()
                    brcancelacion.CreateStoredProcedureCancelacionesPendientes()
                    CLS_FacturasCancelacion_BAL.GetOrCreateReportCancelacionesPendientes()
                Else
                    Dim blc As New CLS_Cancelacion_DAL
                    blc.CreateStoredProcedureCancelacionesPendientes()
                    CLS_FacturasCancelacion_BAL.GetOrCreateReportCancelacionesPendientes()
                End If

                'guardar el catálogo de motivos de cancelación
                Dim catSat As New CLS_CatalogoSAT_BAL
                Dim CancelacionSAT As New CLS_CFDIMotivoCancelacionBAL
                ' Stores the cancellation reasons returned by CLS_CFDIMotivoCancelacionBAL under
                ' the book name "MotivoCancelacion".
                catSat.SaveCatalog("MotivoCancelacion", CancelacionSAT.GetData())

                ' The menu must come first, because RibbonAddItems finds its options by caption in
                ' the menu option table and fails if "Cancelaciones Pendientes" or "Histórico de
                ' Cancelaciones" is not there yet.
                VerifyMenu() ' Verificar el Menú
                VerifyRibbon() ' Verificar Ribbon

                ' Descargar archivo de parámetros locales.
                DownloadLocalXmlParameters()

                ' Commit is reached only after every step above has returned without throwing.
                CHKEbook.CloseWithCommit()

                Return i

            End If
        Catch ex As Exception
            ' A rollback runs only if the connections were already published on SqlHelper; an
            ' exception in the constructor leaves CHKEbook as Nothing and skips it.
            If SqlHelper.CHKConnections IsNot Nothing AndAlso CHKEbook IsNot Nothing Then
                CHKEbook.CloseWithRollBack()
            End If
            ' Only the message is carried into the new exception; the original type and stack
            ' trace are not kept.
            Throw New Exception(ex.Message)
        End Try

        Return 0

    End Function

    ''' <summary>
    ''' Rewrites ParametrosCancelaNET.xml on every install run from the embedded resource.
    ''' </summary>
    Private Sub DownloadLocalXmlParameters()
        ' The path uses the process working directory, not the folder of the executable, so the
        ' file lands wherever the host was started from.
        Dim xmlPath As String = String.Format("{0}\ParametrosCancelaNET.xml", Environment.CurrentDirectory)
        If File.Exists(xmlPath) Then
            File.Delete(xmlPath)
        End If

        Using forFiles As StreamWriter = New StreamWriter(xmlPath)
            ' The contents come from the embedded resource, so each run replaces any local edits.
            ' Any error is passed on to the caller; a failure after the delete leaves no file at all.
            forFiles.Write(My.Resources.ParametrosCancelaNET)
        End Using
    End Sub

#Region "Ebook Methods"

    Public Overrides Function GetAssemblyDescription() As String
        Return AssemblyDescription
    End Function

    Public Overrides Function GetAssemblyIcon() As Image
        Return Nothing
    End Function

    Public Overrides Function GetAssemblyName() As String
        Return m_AssemblyName
    End Function

    Public Overrides Function GetAssemblyUrl() As String
        Return String.Empty
    End Function

    ''' <summary>
    ''' Builds the list in a fixed order and, as a side effect, runs the CreateTableSATsellos script
    ''' against the system connection before adding the cancellation-reason book. Any error is
    ''' rethrown with its message only.
    ''' </summary>
    Public Overrides Function GetDefaultBookStruct() As List(Of CLS_BookStructure)
        Try

            Dim ListBookStruct As New List(Of CLS_BookStructure)

            Dim blGuardados As New CLS_GeneralConfigBAL
            ListBookStruct.Add(blGuardados.GetBookStructure(m_AssemblyName))


            ListBookStruct.Add(CLS_ConfiguracionPacBAL.GetBookStructure(m_AssemblyName))

            Dim blCertificado As New CLS_CertificadoBAL
            ListBookStruct.Add(blCertificado.GetCertificateBookStructure(m_AssemblyName))

            Dim blSerie As New CLS_SerieBAL
            ListBookStruct.Add(blSerie.GetSeriesBookStructure(m_AssemblyName))

            Dim blFoliosControl = New CLS_FoliosControlBAL
            ListBookStruct.Add(blFoliosControl.GetBookStructure(m_AssemblyName))

            Dim blCancelacion = New CLS_FacturasCancelacion_BAL

            Dim recepcionBalc = New CLS_FoliosConsumidos_BAL
            ListBookStruct.Add(recepcionBalc.GetBookStructure(m_AssemblyName))

            ' Both branches add the CLS_FacturasCancelacion_BAL book structure; the demo branch
            ' uses a fresh instance instead of blCancelacion.
            If CONFIG.LicenseSerial = "CLTE-DEMO-XXX0-0000" Then
                Dim brcancelacion As New CLS_FacturasCancelacion_BAL()
                ListBookStruct.Add(brcancelacion.GetBookStructure(m_AssemblyName))
            Else
                ListBookStruct.Add(blCancelacion.GetBookStructure(m_AssemblyName))
            End If
            Dim balt As New CLS_TipoComprobanteBAL
            ListBookStruct.Add(balt.GetTipoOperacionBookStructure())

            Dim balc2 As New CLS_ClasificacionUsuario_BAL
            ListBookStruct.Add(balc2.GetBookStructure(m_AssemblyName))

            Dim balconfig = New CLS_WebServiceConfig_BAL
            ListBookStruct.Add(balconfig.GetBookStructure(m_AssemblyName))

            Dim bal = New CLS_ComprobantesACancelar_BAL
            ListBookStruct.Add(bal.GetBookStructure(m_AssemblyName))

            Dim blc As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CompaniaBAL
            ListBookStruct.Add(blc.GetCompanyInfoBookStructure(m_AssemblyName))

            Dim suppDocumentBL = New CLS_SupportDocument_BAL
            ListBookStruct.Add(suppDocumentBL.GetBookStructure(m_AssemblyName))

            ' Executed on every call, so the script has to be safe to run again against an
            ' existing database.
            Dim queryTable As String = CreateTableSATsellos
            SqlHelper.ExecuteNonQuery(queryTable, CONFIG.SystemConnectionString)

            Dim bf As New CLS_CFDIMotivoCancelacionBAL
            ListBookStruct.Add(bf.GetBookStructure(m_AssemblyName))
            Return ListBookStruct

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

#Region "Menú y Ribbon"

    ''' <summary>
    ''' Builds the main menu tree under an entry named after the module, with Configuración,
    ''' Operación and Procesos branches. It then calls MenuFix to rewrite parameters of older
    ''' entries. The existing items are read once by FindBy, so anything created during this run is
    ''' not in ItemsMenu.
    ''' </summary>
    Public Sub VerifyMenu()
        Try
            Dim MnInfo As New CLS_MenuInfo
            MnInfo.OptionName = m_AssemblyName
            MnInfo.ParentId = 0
            Dim mnBal As New CLS_MENU()
            ' FindBy is given OptionName = module name and ParentId = 0; the list it returns is
            ' what every CreateMenuItem and CreateMenuOption wrapper below searches by caption.
            Dim ItemsMenu As List(Of CLS_MenuInfo) = mnBal.FindBy(MnInfo)
            Dim rptBal As New CLS_ReportBAL()
            Dim bkBal As New CLS_Book()

            ' Menú Principal
            Dim mIdPrincipal As Integer = CreateMenuItem(mnBal, ItemsMenu, 0, m_AssemblyName, "", m_AssemblyName)
            ' Módulo de Configuración
            Dim mIdConfiguracion As Integer = CreateMenuItem(mnBal, ItemsMenu, mIdPrincipal, "Configuración", "", m_AssemblyName)
            ' Configuración Básica
            Dim mIdConfiguracionBasica As Integer = CreateMenuItem(mnBal, ItemsMenu, mIdConfiguracion, "Configuración Básica", "", m_AssemblyName)
            ' These options call mnBal.CreateMenuOption directly and skip the caption lookup that
            ' the local wrappers do. Their parameter codes (F, G, H, E) are the values MenuFix
            ' writes over the older codes.
            Dim mIdOpcionConfiguracion As Integer = mnBal.CreateMenuOption(mIdConfiguracionBasica, "Configuración General", "", "EXE", DefaultApplicationExe, "&USR &PASS A", PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Configuration_Wizard, ImageFormat.Png), "", m_AssemblyName, "")
            Dim mIdOpcionCertificado As Integer = mnBal.CreateMenuOption(mIdConfiguracionBasica, "Certificados", "", "EXE", "Cancelanet.exe", "&USR &PASS F", Nothing, "http://videos.example/tutoriales/certificados", m_AssemblyName, "")
            Dim mIdOpcionSerieCertificado As Integer = mnBal.CreateMenuOption(mIdConfiguracionBasica, "Series/Folios", "", "EXE", "Cancelanet.exe", "&USR &PASS H", Nothing, "http://videos.example/tutoriales/series-folios", m_AssemblyName, "")
            Dim mIdOpcionSerieFoliosControl As Integer = mnBal.CreateMenuOption(mIdConfiguracionBasica, "Control de Folios", "", "EXE", "Cancelanet.exe", "&USR &PASS G", Nothing, "", m_AssemblyName, "")
            Dim mIdOpcionMultiempresa As Integer = mnBal.CreateMenuOption(mIdConfiguracionBasica, "Configuración Multiempresa", "", "EXE", "Cancelanet.exe", "&USR &PASS CFGA", Nothing, "", m_AssemblyName, "")
            Dim mIdOpcionCompany As Integer = mnBal.CreateMenuOption(mIdConfiguracionBasica, "Datos de la Empresa", "", "EXE", "Cancelanet.exe", "&USR &PASS E", PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Company, ImageFormat.Png), "", m_AssemblyName, "")

            'Menú de Operación
            Dim mIdOperacion As Integer = CreateMenuItem(mnBal, ItemsMenu, mIdPrincipal, "Operación", "", m_AssemblyName)

            'Cancelaciones
            Dim mIdDiaria As Integer = CreateMenuItem(mnBal, ItemsMenu, mIdOperacion, "Diaria", "", m_AssemblyName)
            ' Cancelaciones Pendientes
            Dim mIdCancelacionPendiente As Integer = CreateMenuOption(mnBal, ItemsMenu, mIdDiaria, "Cancelaciones Pendientes", "", "EXE", DefaultApplicationExe, "&USR &PASS PCAN 1", PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.cancellation, ImageFormat.Png), "", m_AssemblyName)

            'Reporte de Cancelaciones
            Dim mIdReportePendiente As Integer = CreateMenuOption(mnBal, ItemsMenu, mIdDiaria, "Histórico de Cancelaciones", "", "EXE", DefaultApplicationExe, "&USR &PASS REP 1", PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.report, ImageFormat.Png), "", m_AssemblyName)

            ' Procesos hangs from the main menu; its single option launches the table verification
            ' with the CHK parameter.
            Dim mIdProceso As Integer = CreateMenuItem(mnBal, ItemsMenu, mIdPrincipal, "Procesos", "", m_AssemblyName)
            'Verificador de Tablas
            Dim mIdsVerificador As Integer = mnBal.CreateMenuOption(mIdProceso, "Verificación de Tablas", "", "EXE", "Cancelanet.exe", "&USR &PASS CHK", PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Verification, ImageFormat.Png), "", m_AssemblyName, "")

            'Corrección del ProgramCode en Estuder
            MenuFix()

        Catch ex As Exception
            ' The step name is prefixed so the caller can tell menu failures apart from ribbon
            ' failures.
            Throw New Exception(String.Format("VerifyMenu:  {0}", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Creates, or reuses, a "Cancelaciones" page, an "Operación Diaria" group and two item
    ''' buttons. Ribbon item types are 0 for a page, 1 for a group and 2 for an item.
    ''' </summary>
    Public Sub VerifyRibbon()
        Try
            Dim RibbonPage As Integer
            Dim RibbonGroup As Integer
            Dim rcBAL As New CLS_RibbonConfiguration()
            ' One snapshot of the ribbon configuration is shared by every lookup below;
            ' RibbonFixProgramCode updates it in memory so the later lookups see the corrected
            ' ProgramCode.
            Dim tbRibbonConfig As DataTable = rcBAL.GetSimpleTable

            'Corrección del ProgramCode en Estuder
            RibbonFixProgramCode("Cancelaciones", tbRibbonConfig)

            'Menú Principal
            RibbonPage = RibbonAddPage("Cancelaciones", rcBAL, tbRibbonConfig)

            'Menú del Procesos
            RibbonGroup = RibbonAddGroup("Operación Diaria", RibbonPage, rcBAL, tbRibbonConfig)
            ' These captions must match the Opcion values written by VerifyMenu exactly.
            Dim MenuOptions As New List(Of String)
            MenuOptions.Add("Cancelaciones Pendientes")
            MenuOptions.Add("Histórico de Cancelaciones")
            RibbonAddItems(MenuOptions, RibbonGroup, rcBAL, tbRibbonConfig)
        Catch ex As Exception
            Throw New Exception(String.Format("VerifyRibbon: {0}", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Returns the Id of an entry whose OptionName equals MenuConfig.OptionName, or creates it from
    ''' the two info objects. A found Id of 0 or less counts as not found.
    ''' </summary>
    Public Function CreateMenuItem(ByVal MenuBAL As CLS_MENU, ByVal Menus As List(Of CLS_MenuInfo), ByVal MenuConfig As CLS_MenuInfo, ByVal OptionConfig As CLS_MenuOptionInfo) As Integer
        Dim MenuFound As Integer = MenuFindOptionId(MenuConfig.OptionName, Menus)
        If MenuFound > 0 Then
            Return MenuFound
        End If
        Return MenuBAL.CreateMenuItem(MenuConfig, OptionConfig)
    End Function

    ''' <summary>
    ''' Matches on caption only, so an entry with the same caption under a different parent is
    ''' reused and ParentId is ignored for it.
    ''' </summary>
    Public Function CreateMenuItem(ByVal MenuBAL As CLS_MENU, ByVal Menus As List(Of CLS_MenuInfo), ByVal ParentId As Integer, ByVal Caption As String, ByVal Description As String, ByVal ProgramCode As String) As Integer
        Dim MenuFound As Integer = MenuFindOptionId(Caption, Menus)
        If MenuFound > 0 Then
            Return MenuFound
        End If
        Return MenuBAL.CreateMenuItem(ParentId, Caption, Description, ProgramCode)
    End Function

    ''' <summary>
    ''' The same caption-first lookup, for options that point to an option Id instead of an
    ''' executable path.
    ''' </summary>
    Public Function CreateMenuOption(ByVal MenuBAL As CLS_MENU, ByVal Menus As List(Of CLS_MenuInfo), ByVal ParentId As Integer, ByVal Caption As String, ByVal Description As String, ByVal OptionType As String, ByVal OptionId As Integer, ByVal Icon As Byte(), ByVal UrlDocumentation As String, ByVal ProgramCode As String) As Integer
        Dim MenuFound As Integer = MenuFindOptionId(Caption, Menus)
        If MenuFound > 0 Then
            Return MenuFound
        End If
        Return MenuBAL.CreateMenuOption(ParentId, Caption, Description, OptionType, OptionId, Icon, UrlDocumentation, ProgramCode, "")
    End Function

    ''' <summary>
    ''' The same caption-first lookup, for options that launch an executable with a parameter
    ''' string; the last argument passed on is always an empty string.
    ''' </summary>
    Public Function CreateMenuOption(ByVal MenuBAL As CLS_MENU, ByVal Menus As List(Of CLS_MenuInfo), ByVal ParentId As Integer, ByVal Caption As String, ByVal Description As String, ByVal OptionType As String, ByVal AssemblyPath As String, ByVal Parameters As String, ByVal Icon As Byte(), ByVal UrlDocumentacion As String, ByVal ProgramCode As String) As Integer
        Dim MenuFound As Integer = MenuFindOptionId(Caption, Menus)
        If MenuFound > 0 Then
            Return MenuFound
        End If
        Return MenuBAL.CreateMenuOption(ParentId, Caption, Description, OptionType, AssemblyPath, Parameters, Icon, UrlDocumentacion, ProgramCode, "")
    End Function

    ''' <summary>
    ''' Returns the Id of the first entry with this exact OptionName, or 0 when the list is Nothing
    ''' or has no match; callers treat 0 as "create it".
    ''' </summary>
    Public Function MenuFindOptionId(ByVal OptionName As String, ByVal Menus As List(Of CLS_MenuInfo)) As Integer
        If Menus IsNot Nothing Then
            Dim MenuFound As CLS_MenuInfo = Menus.Find(Function(x) x.OptionName = OptionName)
            If MenuFound IsNot Nothing Then
                Return MenuFound.Id
            End If
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Pages are matched by ProgramCode, description and ItemType 0; the new row is inserted only
    ''' when no match exists.
    ''' </summary>
    Private Function RibbonAddPage(ByVal PageName As String, ByVal RibbonConfigurationBAL As CLS_RibbonConfiguration, ByVal dtRibbonConfig As DataTable) As Integer
        Dim RibbonInfo As New CLS_RibbonConfigurationInfo
        With RibbonInfo
            .Descripcion = PageName
            .ParentId = 0
            .Order = 0
            .ItemType = 0
            .ProgramCode = m_AssemblyName
        End With
        Dim currentId As Integer = RibbonFindElementId(dtRibbonConfig, RibbonInfo)
        If currentId > 0 Then Return currentId
        Return RibbonConfigurationBAL.InsertParent(RibbonInfo)
    End Function

    ''' <summary>
    ''' ParentId is set on insert but is not part of the match, so a group with the same name and
    ''' ProgramCode under another page would be reused.
    ''' </summary>
    Private Function RibbonAddGroup(ByVal GroupName As String, ByVal PageId As Integer, ByVal RibbonConfigurationBAL As CLS_RibbonConfiguration, ByVal dtRibbonConfig As DataTable) As Integer
        Dim RibbonInfo As New CLS_RibbonConfigurationInfo
        With RibbonInfo
            .Descripcion = GroupName
            .ParentId = PageId
            .Order = 0
            .ItemType = 1
            .ProgramCode = m_AssemblyName
        End With
        Dim currentId As Integer = RibbonFindElementId(dtRibbonConfig, RibbonInfo)
        If currentId > 0 Then Return currentId
        Return RibbonConfigurationBAL.InsertParent(RibbonInfo)
    End Function

    ''' <summary>
    ''' Each name is resolved to a menu option row whose first column is taken as the option Id and
    ''' second as its name. If no row matches, GetValue(0) throws and VerifyRibbon reports it.
    ''' </summary>
    Private Sub RibbonAddItems(ByVal MenuOption As List(Of String), ByVal GroupId As Integer, ByVal RibbonConfigurationBAL As CLS_RibbonConfiguration, ByVal dtRibbonConfig As DataTable)
        Dim tb As DataTable = RibbonConfigurationBAL.GetOptionMenu
        For Each OptionMenu As String In MenuOption
            ' Select builds the filter by inserting the caption inside quotes; a caption
            ' containing an apostrophe would change the expression.
            Dim drow As DataRow = tb.Select(String.Format("Opcion = '{0}'", OptionMenu)).GetValue(0)
            Dim OptionId As Integer = CInt(drow(0))
            Dim OpcionName As String = CStr(drow(1))

            Dim RibbonInfo As New CLS_RibbonConfigurationInfo
            With RibbonInfo
                .MenuOptionId = OptionId
                .Descripcion = OpcionName
                .ItemType = 2
                .Order = 0
                .ParentId = GroupId
                .ProgramCode = m_AssemblyName
            End With

            Dim currentId As Integer = RibbonFindElementId(dtRibbonConfig, RibbonInfo)
            ' Items are inserted only when the lookup returns 0 or less, so re-running adds no
            ' duplicates.
            If currentId <= 0 Then RibbonConfigurationBAL.InsertChild(RibbonInfo)
        Next
    End Sub

    ''' <summary>
    ''' Returns the Id of the first row matching ProgramCode, Description and ItemType, or 0 for a
    ''' Nothing or empty table or no match. ItemType is compared as a quoted string in the DataTable
    ''' filter.
    ''' </summary>
    Public Function RibbonFindElementId(ByVal dtRibbonConfig As DataTable, ByVal RibbonConfigurationInfo As CLS_RibbonConfigurationInfo) As Integer
        If dtRibbonConfig IsNot Nothing AndAlso dtRibbonConfig.Rows.Count > 0 Then
            Dim drs() As DataRow = dtRibbonConfig.Select(String.Format("ProgramCode = '{0}' and Description = '{1}' and ItemType = '{2}'", RibbonConfigurationInfo.ProgramCode, RibbonConfigurationInfo.Descripcion, RibbonConfigurationInfo.ItemType))
            If drs IsNot Nothing AndAlso drs.Length > 0 Then
                Return CInt(drs(0)("Id"))
            End If
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Finds a ribbon page by description and sets ProgramCode to the module name on the page, its
    ''' direct children and their children, both in dtRibbonConfig and in dbRibbonConfiguration. It
    ''' returns the rows affected, or 0 when the page is absent. Example: page 5 with groups 7 and 8
    ''' and item 12 under 7 gives the Id list "7,8,12,5".
    ''' </summary>
    Public Function RibbonFixProgramCode(ByVal PageName As String, ByRef dtRibbonConfig As DataTable) As Integer
        Try
            Dim PageId As Integer = 0
            Dim GroupIDs As String = String.Empty

            ' Pages are matched by ItemType 0 and description only, whatever their current
            ' ProgramCode; only the first match is used.
            Dim drPages As DataRow() = dtRibbonConfig.Select(String.Format("ItemType = 0 and Description = '{0}'", PageName))
            If drPages IsNot Nothing AndAlso drPages.Length > 0 Then
                PageId = CInt(drPages(0)("Id"))

                ' Buscar los Grupos
                Dim LastIDs As String = String.Empty
                ' Collects the Ids of rows directly under the page as a comma-separated list.
                Dim drsGroups As DataRow() = dtRibbonConfig.Select(String.Format("ParentId = {0}", PageId))
                If drsGroups IsNot Nothing AndAlso drsGroups.Length > 0 Then
                    For Each dr As DataRow In drsGroups
                        If String.IsNullOrEmpty(LastIDs) Then
                            LastIDs &= dr("Id").ToString
                        Else
                            LastIDs &= String.Format(",{0}", dr("Id").ToString)
                        End If
                    Next
                End If
                If Not String.IsNullOrEmpty(LastIDs) Then
                    ' Second level: rows whose parent is one of the groups; their Ids are appended
                    ' to the same list, which by now always has a comma to follow.
                    drsGroups = dtRibbonConfig.Select(String.Format("ParentId in ({0})", LastIDs))
                    If drsGroups IsNot Nothing AndAlso drsGroups.Length > 0 Then
                        For Each dr As DataRow In drsGroups
                            If String.IsNullOrEmpty(LastIDs) Then
                                LastIDs &= dr("Id").ToString
                            Else
                                LastIDs &= String.Format(",{0}", dr("Id").ToString)
                            End If
                        Next
                    End If
                End If


                ' The page's own Id is added last so the page row is updated too.
                If String.IsNullOrEmpty(LastIDs) Then
                    LastIDs &= CStr(PageId)
                Else
                    LastIDs &= String.Format(",{0}", PageId)
                End If

                If Not String.IsNullOrEmpty(LastIDs) Then
                    ' The in-memory rows are changed as well as the database rows, so the later
                    ' RibbonFindElementId lookups in VerifyRibbon match on the new ProgramCode.
                    Dim drUpdate As DataRow() = dtRibbonConfig.Select(String.Format("Id in ({0})", LastIDs))
                    If drUpdate IsNot Nothing AndAlso drUpdate.Length > 0 Then
                        For Each auxdr As DataRow In drUpdate
                            auxdr("ProgramCode") = m_AssemblyName
                        Next
                        ' Runs on the Estuder connection, outside the CHKEbook commit and
                        ' rollback.
                        Dim queryUpdate As String = String.Format("update dbRibbonConfiguration set ProgramCode = '{0}' where Id in ({1})", m_AssemblyName, LastIDs)
                        Return SqlHelper.ExecuteNonQuery(queryUpdate, CONFIG.EstuderConnectionString)
                    End If
                End If
            End If

            Return 0
        Catch ex As Exception
            Throw New Exception(String.Format("RibbonFixProgramCode: {0}", ex.Message))
        End Try
    End Function

#End Region

#Region "Corrección de la tabla dbdbfile01 de Estuder dentro del sistema Sentinel"

    ''' <summary>
    ''' Rewrites PARAM01 and ARCHIVO01 on module rows of dbdbfile01 with Tipo01 = 1 whose parameters
    ''' use an older code. It returns the affected row count as a Short. An empty table returns 0,
    ''' since Nothing converts to 0 for Short.
    ''' </summary>
    Public Function MenuFix() As Short
        Try
            Dim querySelect As String = "select * from dbdbfile01;"
            Dim dt As DataTable = SqlHelper.ExecuteDatatable(querySelect, CONFIG.EstuderConnectionString)
            ' The whole table is read and then filtered in memory by Select.
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return Nothing

            Dim query As New System.Text.StringBuilder
            ' Rows with a parameter not listed in GetNewParameters produce an empty string and are
            ' left out of the batch.
            Dim drows As DataRow() = dt.Select(String.Format("Tipo01=1 AND ProgramCode = '{0}'", m_AssemblyName))
            If drows IsNot Nothing AndAlso drows.Length > 0 Then
                For Each drow As DataRow In drows
                    Dim newParameters As String = GetNewParameters(drow("PARAM01").ToString)
                    If Not String.IsNullOrEmpty(newParameters) Then
                        ' Format slots: {0} new parameters, {1} row Id, {2} a line break between
                        ' statements, {3} the default executable name. Example: a row with Id 14
                        ' and "&USR &PASS AD" becomes PARAM01 "&USR &PASS F" with ARCHIVO01
                        ' CancelaNET.exe.
                        query.AppendFormat("update dbDBFILE01 set PARAM01='{0}', ARCHIVO01='{3}' where id={1};{2}", newParameters, drow("Id"), vbCrLf, DefaultApplicationExe)
                    End If
                Next
                If String.IsNullOrEmpty(query.ToString) = False Then
                    ' All updates go in one batch, and the count from ExecuteNonQuery is narrowed
                    ' to Short by CShort.
                    Return CShort(SqlHelper.ExecuteNonQuery(query.ToString, CONFIG.EstuderConnectionString))
                End If
            End If
            Return 0
        Catch ex As Exception
            Throw New Exception(String.Format("NIVMEN00ProgramCode: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Maps older parameter strings to the codes used by VerifyMenu: AD to F, AE3 to G, D to E and
    ''' AE to H. Matching is exact, so any other value, including spacing variants, returns an empty
    ''' string.
    ''' </summary>
    Private Function GetNewParameters(ByVal parametro As String) As String
        Select Case parametro
            Case "&USR &PASS AD" : Return "&USR &PASS F"
            Case "&USR &PASS AE3" : Return "&USR &PASS G"
            Case "&USR &PASS D" : Return "&USR &PASS E"
            Case "&USR &PASS AE" : Return "&USR &PASS H"
            Case Else : Return ""
        End Select
    End Function

#End Region

End Class

End Namespace
