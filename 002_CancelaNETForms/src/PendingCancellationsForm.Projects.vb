' Loads pending CFDI cancellations from every configured project into the invoices grid, checks
' the live status of a single selected voucher, and fills in missing voucher data from an external
' source. A project list built by LoadXMLConfig drives everything: LoadPendientes walks it, and
' the RFC lookups search it, so LoadXMLConfig has to run first. Before each project's queries,
' ChangeConfig99Connection rewrites the global connection settings in CONFIG, so whichever project
' was switched last stays active afterwards. LoadedUUIDsDictionary narrows what gets loaded.
' EnviarUUID gathers the UUIDs that no source could resolve, and they are later handed to
' ProjectandUUIDs.
Imports LORVAVEX.MINETRA

Partial Public Class PendingCancellationsForm
  Inherits LORVAVEX.MINETRA.WinForms.eBookGeneralRibbonForm

#Region "Properties"

  ''' <summary>
  ''' Maps an RFC to the UUIDs to load for that company. When it is Nothing or empty, LoadPendientes
  ''' loads every pending cancellation instead, and when it has entries, only the listed UUIDs are
  ''' loaded.
  ''' </summary>
  Private LoadedUUIDsDictionary As Dictionary(Of String, List(Of String))

  Private CancelacionBAL As Satelites.Facturak.BusinessLayer.CLS_CancelacionCFDI

#End Region

#Region "Form Load"

  ''' <summary>
  ''' Imprimir el estatus del CFDi de un comprobante seleccionado.
  ''' </summary>
  ''' <param name="sender"></param>
  ''' <param name="e"></param>
  Private Sub StatusBarButtonItem_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles StatusBarButtonItem.ItemClick
    ' bEnableEvents blocks re-entry while a query is running. The Finally block resets it even
    ' when one of the Exit Sub paths below is taken.
    If bEnableEvents = True Then
      bEnableEvents = False


      Try
        ' Group rows are left out, so a group header counts as no selection. Exactly one data row
        ' has to remain.
        Dim rows As New List(Of Integer)
        For Each selectedRow As Integer In FacturasGridView.GetSelectedRows
          If FacturasGridView.IsGroupRow(selectedRow) = False Then
            rows.Add(selectedRow)
          End If
        Next

        If rows.Count <= 0 Then
          If splash.IsSplashFormVisible Then splash.CloseWaitForm()
          MessageBox.Show("No se ha seleccionado ningún comprobante.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
          Exit Sub
        ElseIf rows.Count > 1 Then
          If splash.IsSplashFormVisible Then splash.CloseWaitForm()
          MessageBox.Show("Debe seleccionar solo un comprobante.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
          Exit Sub
        End If

        Dim row As Integer = rows(0)

        ' The RFC column to read depends on the pending type. Emission rows use the issuer RFC and
        ' every other type uses the receiver RFC. The connection is then switched to the project
        ' registered for that RFC. If no project matches, an exception is thrown, and the Catch
        ' below shows it as a warning.
        Dim rfc As String = FacturasGridView.GetRowCellValue(row, If(TipoPendiente = Satelites.Facturak.EntityObjects.CLS_FacturasCancelacion_Info.eTipoCancelacion.Emision, "RFCEmisor", "RFCReceptor").ToUpper())
        ChangeConfig99ConnectionByRFC(rfc)

        Dim cancelBal As New Satelites.Facturak.BusinessLayer.CLS_FacturasCancelacion_BAL
        ' The voucher is loaded again from storage by NUM_DOC, so the status query uses saved data
        ' rather than the grid values.
        Dim cancelInfo As Satelites.Facturak.EntityObjects.CLS_FacturasCancelacion_Info = cancelBal.GetEntityObject(FacturasGridView.GetRowCellValue(row, "NUM_DOC".ToUpper))
        If cancelInfo Is Nothing Then
          MessageBox.Show("Ocurrió un conflicto al buscar el comprobante, verifique que el comprobante se encuentre guardado en el sistema.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
          Exit Sub
        End If

        ' The status service needs the issuer, the receiver and the UUID, so an empty value in any
        ' of them stops the request here.
        If String.IsNullOrWhiteSpace(cancelInfo.RFCEmisor) OrElse String.IsNullOrWhiteSpace(cancelInfo.RFCReceptor) OrElse String.IsNullOrWhiteSpace(cancelInfo.UUID) Then
          MessageBox.Show("Es necesario que el comprobante tenga los siguientes datos: RFCEmisor, RFCReceptor, Total, UUID. Verifique e intente nuevamente.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
          Exit Sub
        End If

        ' The wait form is disposed when the Using block ends. It is closed explicitly before any
        ' message box so that it never covers the dialog.
        Using splash As New DevExpress.XtraSplashScreen.SplashScreenManager(Me.ParentForm, GetType(LORVAVEX.MINETRA.WinForms.WaitForm1), False, False)
          splash.ShowWaitForm()
          splash.SetWaitFormCaption("Espere un momento...")
          splash.SetWaitFormDescription("Consultando estatus de comprobante")

          Dim cfdiStatusInfo = Satelites.Facturak.BusinessLayer.CLS_ComprobanteBAL.GetCfdiStatus(cancelInfo.RFCEmisor, cancelInfo.RFCReceptor, cancelInfo.Total, cancelInfo.UUID)

          splash.CloseWaitForm()

          If cfdiStatusInfo Is Nothing Then
            MessageBox.Show("No fue posible obtener un estatus.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
          End If

          With cfdiStatusInfo
            ' Placeholder {0} is the line break, and placeholders {1} to {8} are the status
            ' fields, so each field appears on its own line.
            MessageBox.Show(String.Format("RfcEmisor: {1}{0}RfcReceptor: {2}{0}Total: {3}{0}UUID: {4}{0}CodigoEstatus: {5}{0}Estado: {6}{0}EsCancelable: {7}{0}EstatusCancelacion: {8}",
                                          vbNewLine, .RfcEmisor, .RfcReceptor, .Total, .UUID, .CodigoEstatus, .Estado, .EsCancelable, .EstatusCancelacion),
                                          "Estatus CFDI",
                                          MessageBoxButtons.OK, MessageBoxIcon.Information)
          End With
        End Using

      Catch ex As Exception
        MessageBox.Show(String.Format("StatusBarButtonItem_ItemClick: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
      Finally
        bEnableEvents = True
      End Try
    End If
  End Sub

  ''' <summary>
  ''' Builds one Header table by combining the pending rows of every configured project. Rows gain
  ''' status, message and production columns. The related detail rows are added to a DataSet through
  ''' the FoliosConsumidos relation. Any failure is rethrown with the method name in front of the
  ''' message.
  ''' </summary>
  Public Function LoadPendientes(Optional ByVal OnlyInProcess As Boolean = False) As DataTable

    Try

      Dim ds As New DataSet
      Dim dt As New DataTable
      Dim dtDetails As New DataTable

      ' The global connection is switched at the start of each iteration, so the business object
      ' created next and its queries run under this project's settings.
      For Each projectConfig As Satelites.CancelaNET.EntityObjects.CancelacionConfigProjectsConfig In CancelacionConfigInfo.ProjectsConfig
        ChangeConfig99Connection(projectConfig.ProjectId)
        Dim BAL As New Satelites.Facturak.BusinessLayer.CLS_FacturasCancelacion_BAL
        Dim pendientes As DataTable = Nothing

        ' A project whose RFC has no UUID list contributes nothing while the dictionary is
        ' populated, because pendientes stays Nothing.
        If LoadedUUIDsDictionary Is Nothing OrElse Not LoadedUUIDsDictionary.Count > 0 Then
          pendientes = BAL.GetCancelacionesPendientes(TipoPendiente, OnlyInProcess)
        Else
          'Obtener las cancelaciones desde la lista de aplicacion.
          If LoadedUUIDsDictionary.ContainsKey(projectConfig.RFC) AndAlso LoadedUUIDsDictionary(projectConfig.RFC) IsNot Nothing AndAlso LoadedUUIDsDictionary(projectConfig.RFC).Count > 0 Then
            pendientes = BAL.GetCancelaciones(LoadedUUIDsDictionary(projectConfig.RFC))
          End If
        End If

        If pendientes IsNot Nothing Then
          ' The status, message and production columns are added only when missing, so a source
          ' table that already has them keeps its own column types.
          If Not pendientes.Columns.Contains("ESTATUS") Then
            pendientes.Columns.Add("ESTATUS", GetType(String))
          End If

          If Not pendientes.Columns.Contains("MENSAJE") Then
            pendientes.Columns.Add("MENSAJE", GetType(String))
          End If

          If Not pendientes.Columns.Contains("CFDIENPRODUCCION") Then
            pendientes.Columns.Add("CFDIENPRODUCCION", GetType(Boolean))
          End If

          Dim listaDocumentos As New List(Of Integer)
          Dim uuidColumnName As String = pendientes.Columns("UUID").Ordinal.ToString

          Dim gCnsfBal As New Satelites.Facturak.BusinessLayer.CLS_GeneralConfigBAL
          Dim gCnsfConf As CoreFoundation.eBOOK.EntityObjects.Facturak.CLS_GeneralConfigInfo = gCnsfBal.LoadGeneralConfiguracion

          ' This runs once per project, using that project's general configuration. If any project
          ' is outside production, the production column is shown and made the first grouping
          ' level, which separates test vouchers from production ones.
          If gCnsfConf.CFDIEnProduccion = False Then
            Me.EnProduccionGridColumn.Visible = True
            Me.EnProduccionGridColumn.Group()
            Me.EnProduccionGridColumn.GroupIndex = 0
          End If

          ' NUM_DOC values are collected once each, skipping nulls, to request the detail rows
          ' later. The raw status is turned into text, rows whose issuer RFC is blank are flagged
          ' as not found, and each row is stamped with its project's production flag.
          For Each row As DataRow In pendientes.Rows
            If IsDBNull(row("NUM_DOC".ToUpper)) = False Then
              If listaDocumentos.Contains(row("NUM_DOC".ToUpper)) = False Then
                listaDocumentos.Add(row("NUM_DOC".ToUpper))
              End If
            End If

            Dim estatusCancelacion As String = Satelites.Facturak.BusinessLayer.CLS_CancelacionCFDI.GetEstatusCancelacion(row("EstatusCancelacion".ToUpper))
            row("ESTATUS") = estatusCancelacion

            If String.IsNullOrWhiteSpace(row("RFCEmisor".ToUpper()).ToString) Then
              row("MENSAJE") = "^ El comprobante no se encuentra en el sistema."
            End If

            row("CFDIENPRODUCCION") = gCnsfConf.CFDIEnProduccion
          Next

          ' Merge appends each project's rows to one table. The first merge also takes the schema
          ' of the incoming table.
          dt.Merge(pendientes)

          Dim details As DataTable = BAL.GetCancelacionesDetails(listaDocumentos)
          If details IsNot Nothing Then
            dtDetails.Merge(details)
          End If
        End If
      Next

      dt.TableName = "Header"
      dtDetails.TableName = "Details"

      ds.Tables.Add(dt)
      ds.Tables.Add(dtDetails)

      ' The relation is created only when both key columns exist. Passing False for the
      ' constraints means a detail UUID_ without a matching header UUID is still accepted.
      If dt.Columns.Contains("UUID") AndAlso dtDetails.Columns.Contains("UUID_") Then
        Dim rel As New DataRelation("FoliosConsumidos", dt.Columns("UUID"), dtDetails.Columns("UUID_"), False)
        ds.Relations.Add(rel)
      End If

      ' Every header column that has no grid column gets a hidden one with the same field name.
      ' Users can then show it later without the grid being rebuilt.
      For Each col As DataColumn In ds.Tables("Header").Columns
        Dim gridColumn As Object = Me.FacturasGridView.Columns.ColumnByFieldName(col.ColumnName)

        If gridColumn Is Nothing Then
          Dim newGridColumn As New DevExpress.XtraGrid.Columns.GridColumn
          newGridColumn.FieldName = col.ColumnName
          newGridColumn.Caption = col.Caption
          newGridColumn.Visible = False
          Me.FacturasGridView.Columns.Add(newGridColumn)
        End If
      Next

      For Each row As DataRow In ds.Tables("Header").Rows
        Dim state As String = row("ESTATUS").ToString()

        ' Status texts containing SIN or CON are left untouched, and only the others are reduced
        ' to a short label. For example, "Cancelable con aceptación" contains CON, so it stays as
        ' written even though it also contains ACEPTA. A text such as "Rechazada" becomes
        ' "Rechazado". A text matching none of the keywords keeps its original value.
        If state.ToUpper().Contains("SIN") OrElse state.ToUpper().Contains("CON") Then
        Else
          If state.ToUpper().Contains("RECHA") Then
            row("ESTATUS") = "Rechazado"
          ElseIf state.ToUpper().Contains("ACEPTA") Then
            row("ESTATUS") = "Aceptado"
          ElseIf state.ToUpper().Contains("PROCESO") Then
            row("ESTATUS") = "En proceso"
          End If
        End If
      Next
      ' The returned table still belongs to ds, so the FoliosConsumidos relation stays reachable
      ' from the grid for master-detail display.
      Return ds.Tables("Header")

    Catch ex As Exception
      Throw New Exception(String.Format("LoadPendientes: {0}", ex.Message))
    End Try

  End Function

  ''' <summary>
  ''' Creates a default configuration with a single project, made of the company RFC and the current
  ''' ProjectCode, and uses it to load or create a per-project XML file. For ProjectCode 12, the
  ''' file is CancelacionConfig_12.xml. Throws when no company configuration exists.
  ''' </summary>
  Public Sub LoadXMLConfig()
    CancelacionConfigInfo = New Satelites.CancelaNET.EntityObjects.CLS_CancelacionConfig_Info
    Dim cCnsf As CoreFoundation.eBOOK.EntityObjects.DefaultBooks.CLS_CompaniaInfo = New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CompaniaBAL().GetCompaniaInfo
    If cCnsf Is Nothing Then Throw New Exception("No se encuentra la configuración de la Empresa, primero debe configurar su RFC")

    CancelacionConfigInfo.ProjectsConfig = New List(Of Satelites.CancelaNET.EntityObjects.CancelacionConfigProjectsConfig)
    CancelacionConfigInfo.ProjectsConfig.Add(New Satelites.CancelaNET.EntityObjects.CancelacionConfigProjectsConfig() With {.RFC = cCnsf.RFC, .ProjectId = CInt(LORVAVEX.PROCNASA.GLOBAL.CONFIG.ProjectCode)})

    CancelacionConfigInfo = CancelacionConfigInfo.LoadOrSaveFromFile(String.Format("CancelacionConfig_{0}.xml", LORVAVEX.PROCNASA.GLOBAL.CONFIG.ProjectCode))

    ' If the file lists at most one project, that list is replaced with the current company and
    ' project. As a result, a single-project setup always follows the active company, whatever the
    ' file says.
    If CancelacionConfigInfo.ProjectsConfig.Count <= 1 Then
      'Compatibilidad con los descargadas anteriores.
      CancelacionConfigInfo.ProjectsConfig.Clear()
      CancelacionConfigInfo.ProjectsConfig.Add(New Satelites.CancelaNET.EntityObjects.CancelacionConfigProjectsConfig() With {.RFC = cCnsf.RFC, .ProjectId = CInt(LORVAVEX.PROCNASA.GLOBAL.CONFIG.ProjectCode)})
    End If

    ' When several projects are configured, the attempts setting is forced to zero.
    If CancelacionConfigInfo.ProjectsConfig.Count > 1 Then
      CancelacionConfigInfo.GeneralConfig.Attemps = 0
    End If
  End Sub

  ''' <summary>
  ''' Resolves the project from the local system first and falls back to the license service. It
  ''' then copies the project's servers, users, passwords and databases into the global CONFIG, so
  ''' every later data access uses that project. Returns True only when a project with a positive Id
  ''' is found. An Id of zero or less, a missing project, or any exception during lookup all give
  ''' False without throwing.
  ''' </summary>
  Public Function ChangeConfig99Connection(ByVal ProjectId As Integer) As Boolean
    Try
      If ProjectId > 0 Then
        Dim cCnsf As New CoreFoundation.Chk_Net.BusinessLayer.CLS_LicenseServiceProxy
        cCnsf.LicenseServiceActive()
        Dim Project As LORVAVEX.MINETRA.CoreFoundation.CHK_NET.EntityObjects.CLS_ProjectInfo
        Dim CoreBalProject As New CoreFoundation.Chk_Net.BusinessLayer.CLS_Project
        Project = CoreBalProject.GetProjectFromSys(ProjectId)
        If Project Is Nothing Then
          Project = cCnsf.GetProject(ProjectId)
        End If

        Dim customLogo As String = String.Empty
        If Project IsNot Nothing AndAlso Project.Id > 0 Then
          With LORVAVEX.PROCNASA.GLOBAL.CONFIG
            .DbEstuder = Project.EstuderDatabase
            .DbPass = Project.PasswordDatabase
            .DbSystem = Project.EbookDatabase
            .Password = Project.PasswordPassword
            .ProjectName = Project.ConfigurationName
            .Server = Project.PasswordServer
            .Username = Project.PasswordUser
            .LicenseCode = Project.IdSerial.ToString
            .ProjectCode = Project.Id
            .LicenseObjectId = Project.LicenseObjectId
            .LicenseSerial = Project.LicenseSerial

            .SystemConnectionString =
          LORVAVEX.PROCNASA.DataAccess.SqlHelper.BuildSQLConnectionString(Project.EbookServer,
                                                                  Project.EbookUser,
                                                                  Project.EbookPassword,
                                                                  Project.EbookDatabase)
            .EstuderConnectionString =
          LORVAVEX.PROCNASA.DataAccess.SqlHelper.BuildSQLConnectionString(Project.EstuderServer,
                                                                  Project.EstuderUser,
                                                                  Project.EstuderPassword,
                                                                  Project.EstuderDatabase)
            .PassConnectionString =
          LORVAVEX.PROCNASA.DataAccess.SqlHelper.BuildSQLConnectionString(Project.PasswordServer,
                                                                  Project.PasswordUser,
                                                                  Project.PasswordPassword,
                                                                  Project.PasswordDatabase)
            ' The older CONN_STRING_* names are set to the same values just built, so code reading
            ' either set of names sees the same project.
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

  Private Sub ChangeConfig99ConnectionByRFC(ByVal RFC As String)
    ' The RFC match is an exact, case-sensitive comparison. The exception message depends on the
    ' setup: with several projects it points to the monitor XML, and with one project the voucher
    ' belongs to another company.
    Dim projectConfig = CancelacionConfigInfo.ProjectsConfig.Find(Function(x) x.RFC = RFC)
    If projectConfig IsNot Nothing Then
      ChangeConfig99Connection(projectConfig.ProjectId)
    Else
      If CancelacionConfigInfo.ProjectsConfig.Count > 1 Then
        Throw New Exception(String.Format("No se encuentra el proyecto configurado con el RFC: {0}, revisar el XML de configuración del monitor.", RFC))
      Else
        Throw New Exception(String.Format("El comprobante con el RFCReceptor: {0} no corresponde a la compañia configurada.", RFC))
      End If
    End If
  End Sub


  ''' <summary>
  ''' Attaches new invoice-function and Guardata interface objects to the given cancellation object,
  ''' which must already exist.
  ''' </summary>
  Private Sub InstanceCancelacionCFDI(ByRef CancelacionBAL As Satelites.Facturak.BusinessLayer.CLS_CancelacionCFDI)
    Dim invFunctions As New Satelites.Facturak.eFacturasWinForms.CLS_Invoices
    Dim fac2Guard As New Satelites.Facturak.eFacturasWinForms.CLS_Interface2Guardata

    CancelacionBAL.InvoiceFunctions = invFunctions
    CancelacionBAL.Interface2Guardata = fac2Guard
  End Sub

  ''' <summary>
  ''' Returns the ProjectId of the project configured for the RFC. The caller has to pass an RFC
  ''' that exists in ProjectsConfig, because Find returns Nothing otherwise.
  ''' </summary>
  Private Function GetProjectId(ByVal RFC As String) As Integer
    Dim projectConfig = CancelacionConfigInfo.ProjectsConfig.Find(Function(x) x.RFC = RFC)
    Return projectConfig.ProjectId
  End Function

#End Region

#Region "Methods"

  ''' <summary>
  ''' For each voucher in the list returned by BAL, the missing data is looked up in the source
  ''' named by DataSource, either AUDITANET, GUARDATA or VALIDANET. Any other value matches no Case
  ''' and changes nothing. Vouchers that are found are filled in and saved. The UUID of each voucher
  ''' that is not found is added to EnviarUUID.
  ''' </summary>
  Public Sub AutoCompletarInformacionComprobantes(ByVal DataSource As String)
    Try
      LOG("Auto Acompleta Informacion de comprobantes")
      Dim BAL As New Satelites.Facturak.BusinessLayer.CLS_FacturasCancelacion_BAL
      Dim pendientes As DataTable = Nothing
      pendientes = BAL.GetCancelacionesPendientes(TipoPendiente, True)

      Dim cfdi As List(Of Satelites.Facturak.EntityObjects.CLS_FacturasCancelacion_Info) = BAL.GetCancelacionesPorResponderSinRFCEmisorConEstatusEnProceso()

      If cfdi IsNot Nothing AndAlso cfdi.Count > 0 Then
        Dim balCfd = New Satelites.Facturak.BusinessLayer.CLS_ReceivedComprobanteBAL


        Dim connectionStringMaestra As String = Satelites.Facturak.MOD_Funciones.GetProjectConnectionString(Satelites.Facturak.MOD_General.gGeneralConfig.IdGuardataProject)
        Dim gMaestra As New Satelites.Facturak.Business.CLS_gMaestraBAL With {.ConnectionString = connectionStringMaestra}
        Dim eBook As New CoreFoundation.eBOOK.BusinessLayer.CLS_Book
        ' This check runs before the connection string is changed, so eFact_ReceivedCFD is looked
        ' for on the default connection. The gMaestra checks that follow use the master project
        ' connection.
        Dim hasEfact_ReceivedCFD As Boolean = eBook.ChkifBookExists("eFact_ReceivedCFD")
        eBook.ConnectionString = connectionStringMaestra
        Dim hasgMaestra As Boolean = eBook.ChkifBookExists("gMaestra")
        Dim hasAuditaNetBook As Boolean = eBook.ChkifBookExists("gMaestra")
        For Each info In cfdi
          Select Case DataSource.ToUpper()
            Case "AUDITANET"
              If hasAuditaNetBook Then
                Dim guardata As New Satelites.AuditaNET.Core.BusinessLayer.CLS_gMaestraSAT_BAL
                Dim field As New Satelites.AuditaNET.Core.EntityObjects.CLS_gMaestraSATFieldNames
                Dim guardataInfo = guardata.GetEntityObjectsByUUID(info.UUID, field)

                If guardataInfo IsNot Nothing Then
                  With info
                    ' The voucher type is stored as the upper-cased first letter of the source
                    ' type's text. AuditaNET does not provide internal voucher or operation ids,
                    ' so they are reset to 0.
                    .TipoComprobante = guardataInfo.TipoComprobante.ToString.Substring(0, 1).ToUpper()
                    .FechaEmision = guardataInfo.FechaFacturacion
                    .RFCEmisor = guardataInfo.RFCEmisor
                    .RFCReceptor = guardataInfo.RFCReceptor
                    .FolioNumber = guardataInfo.Folio
                    .FolioSerie = guardataInfo.Serie
                    .Total = guardataInfo.Total
                    .ComprobanteId = 0
                    .ComprobanteBookId = 0
                    .OperacionId = 0
                    .OperacionBookId = 0
                    .EmisorRazonSocial = guardataInfo.RazonSocialEmisor
                    .ReceptorRazonSocial = guardataInfo.RazonSocialReceptor
                  End With

                  BAL.Save(info)
                Else
                  ' UUIDs that cannot be resolved build up as a comma-separated list. For example,
                  ' unresolved A followed by unresolved B gives "A,B".
                  If String.IsNullOrEmpty(EnviarUUID) Then
                    EnviarUUID = info.UUID.ToString
                  Else
                    EnviarUUID &= "," & info.UUID.ToString
                  End If
                End If
              End If
            ' Takes the same path as the AuditaNET case, reading from the master book through
            ' gMaestra with the master connection string.
            Case "GUARDATA"
              If hasgMaestra Then
                Dim guardataInfo = gMaestra.GetEntityObjectsByUUID(info.UUID, connectionStringMaestra)
                If guardataInfo IsNot Nothing Then
                  With info
                    .TipoComprobante = guardataInfo.TipoComprobante.ToString.Substring(0, 1).ToUpper()
                    .FechaEmision = guardataInfo.FechaFacturacion
                    .RFCEmisor = guardataInfo.RFCEmisor
                    .RFCReceptor = guardataInfo.RFCReceptor
                    .FolioNumber = guardataInfo.Folio
                    .FolioSerie = guardataInfo.Serie
                    .Total = guardataInfo.Total
                    .ComprobanteId = 0
                    .ComprobanteBookId = 0
                    .OperacionId = 0
                    .OperacionBookId = 0
                    .EmisorRazonSocial = guardataInfo.RazonSocialEmisor
                    .ReceptorRazonSocial = guardataInfo.RazonSocialReceptor
                  End With

                  BAL.Save(info)
                Else
                  If String.IsNullOrEmpty(EnviarUUID) Then
                    EnviarUUID = info.UUID.ToString
                  Else
                    EnviarUUID &= "," & info.UUID.ToString
                  End If
                End If
              End If

            Case "VALIDANET"
              If hasEfact_ReceivedCFD Then
                ' ValidaNET is the only source whose internal voucher and operation ids are
                ' copied. The type letter comes from the operation type, and the total is
                ' converted to Double.
                Dim comprobante As Satelites.Facturak.CLS_ComprobanteInfo = balCfd.GetComprobante(info.UUID)

                If comprobante IsNot Nothing Then

                  With info
                    Dim comprobanteBal As New Satelites.Facturak.BusinessLayer.CLS_ComprobanteBAL
                    Dim tipoCFD As Satelites.Facturak.TypeCFD = comprobanteBal.GetCFDTypeByOperType(comprobante.OperationType)
                    .TipoComprobante = tipoCFD.ToString.Substring(0, 1)
                    .FechaEmision = comprobante.InvoiceDate
                    .RFCEmisor = comprobante.EmisorRFC
                    .RFCReceptor = comprobante.ReceptorRfc
                    .FolioNumber = comprobante.FolioNumber
                    .FolioSerie = comprobante.FolioSeries
                    .Total = Convert.ToDouble(comprobante.Total)
                    .ComprobanteId = comprobante.Id
                    .ComprobanteBookId = comprobante.ComprobanteBookId
                    .OperacionId = comprobante.OperationId
                    .OperacionBookId = comprobante.OperationBookId
                    .EmisorRazonSocial = comprobante.EmisorName
                    .ReceptorRazonSocial = comprobante.ReceptorName
                  End With

                  BAL.Save(info)
                Else
                  If String.IsNullOrEmpty(EnviarUUID) Then
                    EnviarUUID = info.UUID.ToString
                  Else
                    EnviarUUID &= "," & info.UUID.ToString
                  End If
                End If
              End If
          End Select
        Next

        ' The gathered UUIDs are handed over under the current Project only if the list is
        ' non-empty, ContAuto is zero, and there are pending in-process rows. They are then
        ' cleared so the next run starts empty. In every other case they stay in EnviarUUID.
        If (Not String.IsNullOrEmpty(EnviarUUID)) And (ContAuto = 0) And (pendientes.Rows.Count > 0) Then
          ProjectandUUIDs.Add(Project, EnviarUUID)
          EnviarUUID = String.Empty
        End If
      End If
    Catch ex As Exception
      Throw New Exception(String.Format("AutoCompletarInformacionComprobantes: {0}", ex.Message))
    End Try
  End Sub

  ''' <summary>
  ''' Asks the business layer for its last-verify value and rethrows any failure with the method
  ''' name in front of the message.
  ''' </summary>
  Private Function GetLastVerify() As String
    Try
      Dim BAL As New Satelites.Facturak.BusinessLayer.CLS_FacturasCancelacion_BAL
      Return BAL.GetLastVerify()
    Catch ex As Exception
      Throw New Exception("GetLastVerify:" & ex.Message)
    End Try
  End Function

#End Region

End Class
