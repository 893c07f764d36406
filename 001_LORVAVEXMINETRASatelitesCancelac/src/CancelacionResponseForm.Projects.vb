' Loads pending CFDI cancellation records and shows them in a DevExpress grid. The records can
' come from one project or from several, and the form also reports the progress of a background
' task. LoadXMLConfig builds CancelacionConfigInfo, a list of RFC and project pairs, and
' LoadPendientes walks that list in order. For each project it calls ChangeConfig99Connection,
' which overwrites the shared PROCNASA.GLOBAL.CONFIG connection settings, so each query that
' follows reads from that project. Background work reports back through callback_GralCallBack,
' which uses string step codes. The shared bEnableEvents flag blocks ribbon actions, such as the
' Excel export, while the loading splash is shown.
Imports DevExpress.Data
Imports DevExpress.XtraGrid.Columns
Imports LORVAVEX.MINETRA.Satelites.CancelaNET.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Cancelaciones.WinForms
Imports LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Facturak.EntityObjects
Imports LORVAVEX.PROCNASA.BackgroundTask
Imports LORVAVEX.PROCNASA.Controls

Partial Public Class CancelacionResponseForm
    Inherits MINETRA.WinForms.eBookGeneralRibbonForm

    ''' <summary>
    ''' Keeps the grid to a single selection. When a row is added, every other selected handle is
    ''' unselected, and removals are left alone. For example, with rows 2 and 5 selected, selecting
    ''' row 7 unselects 2 and 5, leaving only 7.
    ''' </summary>
    Private Sub FacturasGridView_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Try
            If e.Action = System.ComponentModel.CollectionChangeAction.Add Then
                Dim selectedHandles As Integer() = FacturasGridView.GetSelectedRows()

                ' unselect all records except the newly selected record: 
                For Each handle As Integer In selectedHandles
                    If (handle <> e.ControllerRow) Then
                        FacturasGridView.UnselectRow(handle)
                    End If
                Next
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Handles the step code in e.Response.StepCustom. Each code reads different response fields,
    ''' and a code that matches no Case does nothing. SHOWLOADING clears bEnableEvents and only
    ''' HIDELOADING sets it back, so a task that shows the splash must also hide it, or the export
    ''' button stays inert.
    ''' </summary>
    Private Sub callback_GralCallBack(sender As Object, e As CLS_BackgroundResponse)
        Try
            Dim responseType As String = e.Response.StepCustom 

            Select Case responseType 
                Case "ERROR"
                    MessageBox.Show(e.Response.StrValue, "Información", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Case "CANCEL"
                    MessageBox.Show("Proceso cancelado por el usuario.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Case "SHOWLOADING"
                    bEnableEvents = False
                    ' The bar is reset to zero before showing, so a value left from an earlier run
                    ' is not displayed.
                    LoadingSplash.SetProgressValue(0)
                    LoadingSplash.Show("Espere un momento", "procesando...")
                Case "HIDELOADING"
                    LoadingSplash.Hide()
                    bEnableEvents = True
                Case "PROGRESS" 
                    LoadingSplash.SetCaption(e.Response.MssgGral)
                    LoadingSplash.SetDescription(e.Response.MssgDet)
                    LoadingSplash.SetProgressValue(e.Response.IntValue)
                Case "SETROWMESSAGE"
                    ' Obj must be a DataRow. Any other object, or Nothing, makes TryCast return
                    ' Nothing, and the message is dropped.
                    Dim row As DataRow = TryCast(e.Response.Obj, DataRow)

                    If row IsNot Nothing Then
                        row("MENSAJE") = e.Response.StrValue
                    End If
                Case "UPDATEROW"
                    Dim row As DataRow = TryCast(e.Response.Obj, DataRow)

                    If (row IsNot Nothing)
                        ' The upper-cased key matches the ESTATUSCANCELACION column name used in
                        ' LoadPendientes. The numeric status and its text form in ESTATUS are
                        ' written together so the two columns stay in step.
                        row("EstatusCancelacion".ToUpper()) = e.Response.IntValue
                        row("MENSAJE") = e.Response.StrValue
                        row("ESTATUS") = CLS_CancelacionCFDI.GetEstatusCancelacion(e.Response.IntValue)
                    End If
                Case "FINISHED"
                    MessageBox.Show(e.Response.StrValue, "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End Select
        Catch ex As Exception
            ' Exceptions raised while updating the UI are shown here, prefixed with the handler's
            ' name, instead of going back to the caller.
            MessageBox.Show($"callback_GralCallBack: {ex.Message}", "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub ExportarExcelBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles ExportarExcelBarButtonItem.ItemClick
        ' bEnableEvents blocks a second click, and blocks any click while the loading splash is
        ' up. The Finally block restores the cursor and the flag even when the export throws.
        If bEnableEvents
            bEnableEvents = False
            Cursor = Cursors.WaitCursor

            Try
                ' With no data bound yet, the click does nothing.
                If FacturasGridControl IsNot Nothing AndAlso FacturasGridControl.DataSource IsNot Nothing Then
                    LORVAVEX.MINETRA.WinForms.Common.Classes.CLS_Excel.ExportAndOpenExcelFile(FacturasGridControl)
                End If
            Catch ex As Exception
                MessageBox.Show($"ExportarExcelBarButtonItem_ItemClick: {ex.Message}", "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Finally
                Cursor = Cursors.Default
                bEnableEvents = True
            End Try
        End If
    End Sub
    Private Sub CancelacionResponseForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' The layout is saved only in interactive mode. It is keyed by the form name and
        ' TipoPendiente, so each pending type keeps its own layout. A failure to save is swallowed
        ' so that closing the form is never blocked.
        If IsAutomatic = False
            Try
                Dim xLayaouts As New LORVAVEX.MINETRA.WinForms.Common.Classes.CLS_xtraGridControl()

                xLayaouts.SaveDevexpressLayout(Name, CStr(TipoPendiente), FacturasGridView)
            Catch
            
            End Try
        End If
    End Sub
    
    ''' <summary>
    ''' Builds a DataSet holding Header and Details tables merged from every configured project, and
    ''' returns the Header table. The Header table still belongs to that DataSet, so the relation to
    ''' Details remains reachable from it. Afterwards the global connection is left pointing at the
    ''' last project in the list.
    ''' </summary>
    Public Function LoadPendientes(Optional OnlyInProcess As Boolean = False) As DataTable
        Try
            Dim FullDataSet As New DataSet()
            Dim FullHeaders As New DataTable()
            Dim FullDetails As New DataTable()
        
            For Each proC As CancelacionConfigProjectsConfig In CancelacionConfigInfo.ProjectsConfig
                ' A failed switch raises an error only when the project is not the current
                ' ProjectCode. If the switch to the current project fails, loading goes on with
                ' the existing connection.
                If ChangeConfig99Connection(proC.ProjectId) = False AndAlso proC.ProjectId <> PROCNASA.GLOBAL.CONFIG.ProjectCode Then
                    Throw New Exception($"No se pudo cambiar la conexión al proyecto: {proC.ProjectId}, revisar el XML de configuración del monitor.")
                End If

                Dim PendientesBAL As New CLS_FacturasCancelacion_BAL()
                Dim PendientesTB As DataTable = Nothing

                ' With no preloaded UUIDs, all pending records of TipoPendiente are queried.
                ' Otherwise only projects whose RFC maps to a non-empty UUID list are queried.
                ' Every other project leaves PendientesTB as Nothing and adds nothing.
                If LoadedUUIDsDictionary Is Nothing OrElse LoadedUUIDsDictionary.Count <= 0
                    PendientesTB = PendientesBAL.GetCancelacionesPendientes(TipoPendiente, OnlyInProcess)
                Else
                    If LoadedUUIDsDictionary.ContainsKey(proC.RFC) AndAlso LoadedUUIDsDictionary(proC.RFC) IsNot Nothing AndAlso LoadedUUIDsDictionary(proC.RFC).Count > 0
                        PendientesTB = PendientesBAL.GetCancelaciones(LoadedUUIDsDictionary(proC.RFC))
                    End If
                End If

                If PendientesTB IsNot Nothing
    
                    ' These computed columns are added before the rows are filled, so every
                    ' project's table has them when it is merged.
                    If PendientesTB.Columns.Contains("ESTATUS") = False Then PendientesTB.Columns.Add("ESTATUS", GetType(String))
                    If PendientesTB.Columns.Contains("MENSAJE") = False Then PendientesTB.Columns.Add("MENSAJE", GetType(String))
                
                    If PendientesTB.Columns.Contains("CFDIENPRODUCCION") = False Then PendientesTB.Columns.Add("CFDIENPRODUCCION", GetType(Boolean))

                    Dim LoadedNumDocs As List(Of Integer) = New List(Of Integer)()
                    ' The general configuration is read after the connection switch, so
                    ' CFDIEnProduccion belongs to this project. If any project is not in
                    ' production, the grid is grouped by that flag at the first level.
                    Dim BAL As New Facturak.BusinessLayer.CLS_GeneralConfigBAL()
                    Dim gGeneralConfig As CoreFoundation.eBOOK.EntityObjects.Facturak.CLS_GeneralConfigInfo = BAL.LoadGeneralConfiguracion()
            
                    If gGeneralConfig.CFDIEnProduccion = False
                        EnProduccionGridColumn.Visible = True
                        EnProduccionGridColumn.Group()
                        EnProduccionGridColumn.GroupIndex = 0
                    End If
                
                    For Each R As DataRow In PendientesTB.Rows
                    
                        ' LoadedNumDocs is rebuilt for each project and holds its distinct,
                        ' non-null NUM_DOC values. The detail query below runs on the same project
                        ' connection.
                        If IsDBNull(R("NUM_DOC".ToUpper())) = False
                            If LoadedNumDocs.Contains(R("NUM_DOC".ToUpper())) = False
                                LoadedNumDocs.Add(R("NUM_DOC".ToUpper()))
                            End If
                        End If
                    
                        Dim EstatusCancelacion As String = CLS_CancelacionCFDI.GetEstatusCancelacion(R("EstatusCancelacion".ToUpper()))
	                
                        R("ESTATUS") = EstatusCancelacion
                    
                        ' A DBNull RFCEmisor turns into an empty string through ToString, so a
                        ' null value also gets the not-found message.
                        If String.IsNullOrWhiteSpace(R("RFCEmisor".ToUpper()).ToString()) = True
                            R("MENSAJE") = "^ El comprobante no se encuentra en el sistema."
                        End If
                    
                        R("CFDIENPRODUCCION") = gGeneralConfig.CFDIEnProduccion
                    Next
                
                    ' FullHeaders starts with no schema. Merge adds missing columns by default, so
                    ' the first project defines the columns and later projects can only add to
                    ' them.
                    FullHeaders.Merge(PendientesTB)
                
                     
                    Dim PendientesDetTb As DataTable = PendientesBAL.GetCancelacionesDetails(LoadedNumDocs)
                
                    If PendientesDetTb IsNot Nothing Then
                        FullDetails.Merge(PendientesDetTb)
                    End If
                End If
            Next
        
            ' Both tables are named before they are added to the DataSet, because the Header table
            ' is looked up by that name further down.
            FullHeaders.TableName = "Header"
            FullDetails.TableName = "Details"
        
            FullDataSet.Tables.Add(FullHeaders)
            FullDataSet.Tables.Add(FullDetails)
         
            ' The relation is added only when both key columns exist. Constraints are not created,
            ' so detail rows whose UUID_ has no header row do not throw.
            If FullHeaders.Columns.Contains("UUID") = True AndAlso FullDetails.Columns.Contains("UUID_") = True 
                Dim RelacionFoliosConsumidos As New DataRelation("FoliosConsumidos", FullHeaders.Columns("UUID"), FullDetails.Columns("UUID_"),False)
                FullDataSet.Relations.Add(RelacionFoliosConsumidos)
            End If
        
            ' Each header column without a grid column gets a hidden one, so the user can choose
            ' to show it. Columns that already exist, from the designer or a restored layout, are
            ' left as they are.
            For Each dcF As DataColumn In FullDataSet.Tables("Header").Columns
                Dim gridField As Object = FacturasGridView.Columns.ColumnByFieldName(dcF.ColumnName)
                If gridField Is Nothing Then
                    Dim gridColumn As New GridColumn With
                        {
                            .FieldName = dcF.ColumnName,
                            .Caption = dcF.Caption,
                            .Visible = False
                        }
                    FacturasGridView.Columns.Add(gridColumn)
                End If
            Next
        
            Return FullDataSet.Tables("Header")
        Catch ex As Exception
            Throw New Exception($"LoadPendientes: {ex.Message}")
        End Try
    End Function
    
    ''' <summary>
    ''' Requires company data; without it an exception is thrown. A default configuration is seeded
    ''' with one entry, the company RFC and the current ProjectCode. It is then handed to
    ''' LoadOrSaveFromFile with a file name built from ProjectId, and the object returned replaces
    ''' the seeded one.
    ''' </summary>
    Public Sub LoadXMLConfig()
        Dim BAL As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CompaniaBAL()
        Dim gCompania As CoreFoundation.eBook.EntityObjects.DefaultBooks.CLS_CompaniaInfo = BAL.GetCompaniaInfo()

        If gCompania Is Nothing Then Throw New Exception("No se encuentra la configuración de la Empresa, primero debe configurar su RFC")

        CancelacionConfigInfo = New CLS_CancelacionConfig_Info()
        CancelacionConfigInfo.ProjectsConfig = New List(Of CancelacionConfigProjectsConfig)
        
        CancelacionConfigInfo.ProjectsConfig.Add(New CancelacionConfigProjectsConfig() With {.RFC = gCompania.Rfc, .ProjectId = PROCNASA.GLOBAL.CONFIG.ProjectCode})

        CancelacionConfigInfo = CancelacionConfigInfo.LoadOrSaveFromFile($"CancelacionConfig_{ProjectId}.xml")
        
        ' The check is less than or equal to one, so it also covers a file that yields no projects
        ' at all.
        If CancelacionConfigInfo.ProjectsConfig.Count <= 1 'Por seguridad se asegura que se apunte al proyecto seleccionado
            CancelacionConfigInfo.ProjectsConfig.Clear()
            CancelacionConfigInfo.ProjectsConfig.Add(New CancelacionConfigProjectsConfig() With {.RFC = gCompania.Rfc, .ProjectId = PROCNASA.GLOBAL.CONFIG.ProjectCode})
        End If

        ' In multi-project mode, GeneralConfig.Attemps is forced to zero, whatever the file
        ' contains.
        If CancelacionConfigInfo.ProjectsConfig.Count > 1
            CancelacionConfigInfo.GeneralConfig.Attemps = 0
        End If
    End Sub

    ''' <summary>
    ''' A ProjectId of zero or less returns False at once. The project is looked up in the system
    ''' store first and in the license service if not found there. On a match, the global database
    ''' names, credentials, license fields, ProjectCode and connection strings are all replaced. Any
    ''' exception along the way makes the method return False.
    ''' </summary>
    Public Function ChangeConfig99Connection(ProjectId As Integer) As Boolean
        Try
            If ProjectId > 0
                Dim licenseServiceProxy As New CoreFoundation.Chk_Net.BusinessLayer.CLS_LicenseServiceProxy()
                licenseServiceProxy.LicenseServiceActive()

                Dim ProjectBAL As New CoreFoundation.Chk_Net.BusinessLayer.CLS_Project()
                Dim ProjectInfo As CoreFoundation.CHK_NET.EntityObjects.CLS_ProjectInfo = ProjectBAL.GetProjectFromSys(ProjectId)
                
                If ProjectInfo Is Nothing Then
                    ProjectInfo = licenseServiceProxy.GetProject(ProjectId)
                End If

                Dim LicenseSerial As String = String.Empty
    
                If ProjectInfo IsNot Nothing AndAlso ProjectInfo.Id > 0
                    With PROCNASA.GLOBAL.CONFIG
                        .DbSystem = ProjectInfo.EbookDatabase
                        .DbEstuder = ProjectInfo.EstuderDatabase
                        .DbPass = ProjectInfo.PasswordDatabase
                        .ProjectName = ProjectInfo.ConfigurationName
                        .LicenseSerial = ProjectInfo.LicenseSerial
                        .LicenseObjectId = ProjectInfo.LicenseObjectId
                        .ProjectCode = ProjectInfo.Id

                        .SystemConnectionString = PROCNASA.DataAccess.SqlHelper.BuildSQLConnectionString(ProjectInfo.EbookServer, ProjectInfo.EbookUser, ProjectInfo.EbookPassword, ProjectInfo.EbookDatabase)
                        .EstuderConnectionString = PROCNASA.DataAccess.SqlHelper.BuildSQLConnectionString(ProjectInfo.EstuderServer, ProjectInfo.EstuderUser, ProjectInfo.EstuderPassword, ProjectInfo.EstuderDatabase)
                        .PassConnectionString = PROCNASA.DataAccess.SqlHelper.BuildSQLConnectionString(ProjectInfo.PasswordServer, ProjectInfo.PasswordUser, ProjectInfo.PasswordPassword, ProjectInfo.PasswordDatabase)
                        
                        ' The older CONN_STRING_ names do not match the new ones one to one. SIST
                        ' gets the Estuder string, BOOK gets the system string, and PASS gets the
                        ' password string.
                        .CONN_STRING_SIST = .EstuderConnectionString
                        .CONN_STRING_PASS = .PassConnectionString
                        .CONN_STRING_BOOK = .SystemConnectionString
                    End With

                    Return True
                End If
            End If
        Catch
        
        End Try

        Return False
    End Function
    
    ''' <summary>
    ''' The result of the connection switch is not checked. An unknown RFC throws. With several
    ''' projects configured the message names the missing project, and in single-project mode it
    ''' reports that the RFC does not belong to the configured company.
    ''' </summary>
    Private Sub ChangeConfig99ConnectionByRFC(RFC As String)
        Dim PC As CancelacionConfigProjectsConfig = CancelacionConfigInfo.ProjectsConfig.Find(Function(pc1 As CancelacionConfigProjectsConfig) pc1.RFC = RFC)

        If PC IsNot Nothing
            ChangeConfig99Connection(PC.ProjectId)
        Else
            If CancelacionConfigInfo.ProjectsConfig.Count > 1
                Throw New Exception($"No se encuentra el proyecto configurado con el RFC: {RFC}, revisar el XML de configuración del monitor.")
            Else

                Throw New Exception($"El comprobante con el RFCReceptor: {RFC} no corresponde a la compañia configurada.")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Attaches new invoice and interface instances to the given cancellation object on every call.
    ''' </summary>
    Private Sub InstanceCancelacionCFDI(ByRef CancelacionBAL As CLS_CancelacionCFDI)
        Dim CFDIInvoices As New Facturak.eFacturasWinForms.CLS_Invoices()
        Dim CFDIInterface2Guardata As New Facturak.eFacturasWinForms.CLS_Interface2Guardata()
        
        CancelacionBAL.InvoiceFunctions = CFDIInvoices
        CancelacionBAL.Interface2Guardata = CFDIInterface2Guardata
    End Sub

    ''' <summary>
    ''' Find returns Nothing when the RFC has no entry, and reading ProjectId then throws. Callers
    ''' must pass an RFC that is in the configuration.
    ''' </summary>
    Private Function GetProjectId(RFC As String) As Integer
        Dim pc As CancelacionConfigProjectsConfig = CancelacionConfigInfo.ProjectsConfig.Find(Function(pc1 As CancelacionConfigProjectsConfig) pc1.RFC = RFC)

        Return pc.ProjectId
    End Function

    ''' <summary>
    ''' Fills in the issuer and amount fields of comprobantes awaiting a response that have no
    ''' issuer, and saves each one. The data comes from the source named by DataSource, compared in
    ''' upper case. A value that matches no Case updates nothing.
    ''' </summary>
    Public Sub AutoCompletarInformacionComprobantes(DataSource As String)
        Try
            Dim CancelacionBAL As New CLS_FacturasCancelacion_BAL()
            Dim Comprobantes As List(Of CLS_FacturasCancelacion_Info) = CancelacionBAL.GetCancelacionesPorResponderSinEmisor()
        
            If Comprobantes IsNot Nothing AndAlso Comprobantes.Count > 0
        
                Dim BAL As New Facturak.BusinessLayer.CLS_ReceivedComprobanteBAL()
                Dim ProjectConnectionString As String = Facturak.MOD_Funciones.GetProjectConnectionString(Facturak.MOD_General.gGeneralConfig.IdGuardataProject)
            
                Dim gMaestraBAL As New Facturak.Business.CLS_gMaestraBAL()
                gMaestraBAL.ConnectionString = ProjectConnectionString
            
                Dim BOOKBAL As New CoreFoundation.eBOOK.BusinessLayer.CLS_Book()
                ' This check runs before ConnectionString is set to the project, so it uses the
                ' book object's initial connection. The two gMaestra checks below use the project
                ' connection.
                Dim bOOKexistseFact_ReceivedCFD As Boolean = BOOKBAL.ChkifBookExists("eFact_ReceivedCFD")
            
                BOOKBAL.ConnectionString = ProjectConnectionString
                Dim bOOKexistsGuarData As Boolean = BOOKBAL.ChkifBookExists("gMaestra")
                Dim bOOKexistsAudita As Boolean = BOOKBAL.ChkifBookExists("gMaestra")

                ' The book checks are done once, before the loop. If a source's book is missing,
                ' every record is skipped for that source.
                For Each comprobante In Comprobantes
                    Select Case DataSource.ToUpper
                        Case "AUDITANET"
                            If bOOKexistsAudita 
                                Dim gMaestraAuditaBAL As New AuditaNET.Core.BusinessLayer.CLS_gMaestraSAT_BAL()
                                Dim CFDI As Guardata.Core.EntityObjects.CLS_gMaestraInfo = gMaestraAuditaBAL.GetEntityObjectsByUUID(comprobante.UUID, New AuditaNET.Core.EntityObjects.CLS_gMaestraSATFieldNames)

                                If CFDI IsNot Nothing
                                    With comprobante
                                        ' Only the first character of the type's text is kept,
                                        ' upper-cased. For example, "ingreso" becomes "I". An
                                        ' empty type string would throw in Substring, and that
                                        ' would stop the remaining records.
                                        .TipoComprobante = CFDI.TipoComprobante.ToString.Substring(0, 1).ToUpper
                                        .FechaEmision = CFDI.FechaFacturacion
                                    
                                        .RFCEmisor = CFDI.RFCEmisor
                                        .RFCReceptor = CFDI.RFCReceptor
                                        .FolioNumber = CFDI.Folio
                                        .FolioSerie = CFDI.Serie
                                        .Total = CFDI.Total
                                    
                                        ' This source has no local comprobante or operation ids,
                                        ' so they are stored as zero.
                                        .ComprobanteId = 0
                                        .ComprobanteBookId = 0
                                        .OperacionId = 0
                                        .OperacionBookId = 0
                                    
                                        .EmisorRazonSocial = CFDI.RazonSocialEmisor
                                        .ReceptorRazonSocial = CFDI.RazonSocialReceptor
                                    End With
                                
                                    ' Each record is saved as soon as it is filled. If a later
                                    ' record fails, the ones already saved stay saved.
                                    CancelacionBAL.Save(comprobante)
                                End If
                            End If
                        
                        Case "GUARDATA"
                            If bOOKexistsGuarData Then
                                Dim CFDI As Facturak.Entity.CLS_gMaestraInfo = gMaestraBAL.GetEntityObjectsByUUID(comprobante.UUID, ProjectConnectionString)
                                                         
                                If CFDI IsNot Nothing
                                    With comprobante
                                        .TipoComprobante = CFDI.TipoComprobante.ToString.Substring(0, 1).ToUpper
                                        .FechaEmision = CFDI.FechaFacturacion

                                        .RFCEmisor = CFDI.RFCEmisor
                                        .RFCReceptor = CFDI.RFCReceptor
                                        .FolioNumber = CFDI.Folio
                                        .FolioSerie = CFDI.Serie
                                        .Total = CFDI.Total
                                    
                                        .ComprobanteId = 0
                                        .ComprobanteBookId = 0
                                        .OperacionId = 0
                                        .OperacionBookId = 0
                                    
                                        .EmisorRazonSocial = CFDI.RazonSocialEmisor
                                        .ReceptorRazonSocial = CFDI.RazonSocialReceptor
                                    End With
                                
                                    CancelacionBAL.Save(comprobante)
                                End If
                            End If
                        
                        Case "VALIDANET"
                            If bOOKexistseFact_ReceivedCFD Then
                                Dim CFDI As Facturak.CLS_ComprobanteInfo = BAL.GetComprobante(comprobante.UUID)
                            
                                If CFDI IsNot Nothing Then
                                    With comprobante
                                        ' Here the type letter comes from the operation type and
                                        ' is not upper-cased. The local comprobante and operation
                                        ' ids are kept.
                                        .TipoComprobante = New Facturak.BusinessLayer.CLS_ComprobanteBAL().GetCFDTypeByOperType(CFDI.OperationType).ToString().Substring(0, 1)
                                        .FechaEmision = CFDI.InvoiceDate
                                        
                                        .RFCEmisor = CFDI.EmisorRFC 
                                        .RFCReceptor = CFDI.ReceptorRfc
                                        .FolioNumber = CFDI.FolioNumber
                                        .FolioSerie = CFDI.FolioSeries 
                                        .Total = CFDI.Total
                                    
                                        .ComprobanteId = CFDI.Id
                                        .ComprobanteBookId = CFDI.ComprobanteBookId
                                        .OperacionId = CFDI.OperationId 
                                        .OperacionBookId = CFDI.OperationBookId
                                    
                                        .EmisorRazonSocial = CFDI.EmisorName 
                                        .ReceptorRazonSocial = CFDI.ReceptorName
                                    End With
                                
                                    CancelacionBAL.Save(comprobante)
                                End If
                            End If
                    End Select
                Next
            End If
        Catch ex As Exception
            Throw New Exception($"AutoCompletarInformacionComprobantes: {ex.Message}") 
        End Try
    End Sub

    Private Sub FacturasGridControl_Click(sender As Object, e As EventArgs) Handles FacturasGridControl.Click
        
    End Sub

    ''' <summary>
    ''' Returns the business layer's last verification value, and rethrows any error with the method
    ''' name prefixed.
    ''' </summary>
    Private Function GetLastVerify() As String
        Try
            Dim BAL As New CLS_FacturasCancelacion_BAL()

            Return BAL.GetLastVerify()
        Catch ex As Exception
            Throw New Exception("GetLastVerify:" & ex.Message)
        End Try
    End Function

End Class
