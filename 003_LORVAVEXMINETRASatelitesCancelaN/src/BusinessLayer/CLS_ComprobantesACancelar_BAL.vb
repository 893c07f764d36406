' Manages the book of tax vouchers (CFDI) that need cancelling: it describes the book's field
' template, wraps a data-access object for reads and saves, and runs a bulk cancellation over rows
' supplied by a caller. For each valid row, CancelacionMasiva fills a stored entity, normalises
' the SAT motive, queries the voucher's status through ConsultarComprobante, and calls
' CancelarComprobante only for current vouchers whose cancellability allows it. Both of those
' methods always save the entity in their Finally blocks, so every queried row is persisted even
' when the remote call fails. Progress and results are reported as string-tagged events on a
' background callback. ActualizaCancelacionesPendientes separately reconciles a table of pending
' cancellations into the "eFactCancelacion" book, inserting missing UUIDs first and then updating
' matching rows.
Imports System.Text.RegularExpressions

Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.PROCNASA.BackgroundTask
Imports LORVAVEX.PROCNASA.Funciones
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.[GLOBAL]

Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.Facturak
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks
Imports CFDLib.Bussines

Imports LORVAVEX.MINETRA.Satelites.Facturak
Imports LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Facturak.EntityObjects

Imports LORVAVEX.MINETRA.Satelites.CancelaNET.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.CancelaNET.DataLayer

Namespace BusinessLayer
''' <summary>
''' The single DAL instance is the only state kept, so the connection string set through
''' ConnectionString is shared by every read and save and by the transaction that
''' CancelarComprobante opens.
''' </summary>
Public Class CLS_ComprobantesACancelar_BAL

#Region "Datos miembro"

    ''' <summary>
    ''' Written into the template's Version by GetBookStructure.
    ''' </summary>
    Public Const TemplateVersion As String = "1.0.0.3"
    ''' <summary>
    ''' Serves as the book name, the template description and part of the module name, so renaming
    ''' it changes all three at once.
    ''' </summary>
    Public Const BookName As String = "ComprobantesACancelar"

    ''' <summary>
    ''' Created in the constructor and never replaced; every data method in this class delegates to
    ''' it.
    ''' </summary>
    Protected m_ComprobantesACancelar_DAL As CLS_ComprobantesACancelar_DAL

    ''' <summary>
    ''' Holds no value of its own: get and set pass straight through to the DAL, which the
    ''' constructor has already created.
    ''' </summary>
    Public Property ConnectionString As String
        Get
            Return Me.m_ComprobantesACancelar_DAL.ConnectionString
        End Get
        Set(value As String)
            Me.m_ComprobantesACancelar_DAL.ConnectionString = value
        End Set
    End Property

#End Region

#Region "Constructores"

    Public Sub New()
        Me.m_ComprobantesACancelar_DAL = New CLS_ComprobantesACancelar_DAL()
    End Sub

#End Region

#Region "Funciones y Subs publicas del BAL"

    ''' <summary>
    ''' Assembles the book description from three parts: book info with status NotSet, a template
    ''' whose fields come from GetTemplateFields, and the module name. Any failure is written to the
    ''' console and rethrown as a plain Exception that carries only the prefixed message text.
    ''' </summary>
    Public Function GetBookStructure(AssemblyName As String) As CLS_BookStructure

        Try
            ' Produces "Book ComprobantesACancelar".
            Dim ModuleName As String = String.Format("Book {0}", BookName)

            '*************************************************
            '*** Inicializamos el Info del libro principal ***
            '*************************************************
            Dim Book As New CLS_BookInfo
            With Book
                .Name = BookName
                .Description = "Comprobantes que requieren cancelación"
                .Status = CLS_BookInfo.eStatus.NotSet
            End With

            '*************************************************
            '*** Inicializamos el Info del Template principal ***
            '*************************************************
            Dim TemplateInfo As CLS_Template = New CLS_Template
            With TemplateInfo
                .Version = TemplateVersion
                .Description = BookName
                .Fields = GetTemplateFields()
            End With

            '*************************************************
            '*** Inicializamos el Info de la Estructura del Libro ***
            '*************************************************
            Return New CLS_BookStructure(AssemblyName, _
                                         Book, _
                                         ModuleName, _
                                         TemplateInfo)

        Catch ex As Exception
            Dim Mssg As String = String.Format("GetBookStructure: {0}", ex.Message)

            Console.WriteLine(Mssg)

            Throw New Exception(Mssg)
        End Try

    End Function

    ''' <summary>
    ''' Builds 16 header-section ("E") fields, all at X=5 with width 112, stacked 21 units apart
    ''' from Y=5. TabIndex rises by 4 from 4 to 60; FechaEmision sets none. The order in which
    ''' fields are added is not their vertical order: Acuse is added after EstatusCancelacion but
    ''' placed at Y=194, between Cancelado (173) and Estatus (215).
    ''' </summary>
    Public Shared Function GetTemplateFields() As CLS_Template_Field_Collection
        Dim TemplateFields As New CLS_Template_Field_Collection

        '****************************************************
        '*** Agregamos el Diseño del Template, iniciando
        '*** por los campos del Encabezado
        '****************************************************

        Dim Field As New CLS_Template_Fields
        ' The only field that leaves TabIndex unset, so it keeps whatever default
        ' CLS_Template_Fields gives it.
        With Field
            .Description = "FechaEmision"
            .SectionType = "E"c
            .FieldType = "FECHA"
            .FieldName = "FechaEmision"
            .Coord_X = 5
            .Coord_Y = 5
            .Width = 112
        End With
        TemplateFields.Add(Field)
        Field = New CLS_Template_Fields
        With Field
            .Description = "FechaTimbrado"
            .SectionType = "E"c
            .FieldType = "FECHA"
            .TabIndex = 4
            .FieldName = "FechaTimbrado"
            .Coord_X = 5
            .Coord_Y = 26
            .Width = 112
        End With
        TemplateFields.Add(Field)
        Field = New CLS_Template_Fields
        With Field
            .Description = "Serie"
            .SectionType = "E"c
            .FieldType = "TEXTO"
            .Length = 100
            .TabIndex = 8
            .FieldName = "Serie"
            .Coord_X = 5
            .Coord_Y = 47
            .Width = 112
        End With
        TemplateFields.Add(Field)
        Field = New CLS_Template_Fields
        With Field
            .Description = "Folio"
            .SectionType = "E"c
            .FieldType = "TEXTO"
            .Length = 100
            .TabIndex = 12
            .FieldName = "Folio"
            .Coord_X = 5
            .Coord_Y = 68
            .Width = 112
        End With
        TemplateFields.Add(Field)
        Field = New CLS_Template_Fields
        With Field
            .Description = "RFCEmisor"
            .SectionType = "E"c
            .FieldType = "TEXTO"
            .Length = 50
            .TabIndex = 16
            .FieldName = "RFCEmisor"
            .Coord_X = 5
            .Coord_Y = 89
            .Width = 112
        End With
        TemplateFields.Add(Field)
        Field = New CLS_Template_Fields
        With Field
            .Description = "RFCReceptor"
            .SectionType = "E"c
            .FieldType = "TEXTO"
            .Length = 50
            .TabIndex = 20
            .FieldName = "RFCReceptor"
            .Coord_X = 5
            .Coord_Y = 110
            .Width = 112
        End With
        TemplateFields.Add(Field)
        Field = New CLS_Template_Fields
        With Field
            .Description = "UUID"
            .SectionType = "E"c
            ' UUID is the key that CancelacionMasiva uses to look up an existing entity through
            ' GetEntityObject(UUID).
            .FieldType = "CLAVE"
            .TabIndex = 24
            .FieldName = "UUID"
            .Coord_X = 5
            .Coord_Y = 131
            .Width = 112
        End With
        TemplateFields.Add(Field)
        Field = New CLS_Template_Fields
        With Field
            .Description = "Total"
            .SectionType = "E"c
            .FieldType = "NUMERO"
            .TabIndex = 28
            ' Total is the only field given a Letter.
            .Letter = "A"
            .FieldName = "Total"
            .Coord_X = 5
            .Coord_Y = 152
            .Width = 112
        End With
        TemplateFields.Add(Field)
        Field = New CLS_Template_Fields
        With Field
            .Description = "Cancelado"
            .SectionType = "E"c
            .FieldType = "SINO"
            .TabIndex = 32
            .FieldName = "Cancelado"
            ' Cancelado is the only field given a DefaultValue; it is stored as the text "False"
            ' rather than as a Boolean.
            .DefaultValue = "False"
            .Coord_X = 5
            .Coord_Y = 173
            .Width = 112
        End With
        TemplateFields.Add(Field)
        Field = New CLS_Template_Fields
        With Field
            .Description = "Estatus"
            .SectionType = "E"c
            .FieldType = "TEXTO"
            .Length = 50
            .TabIndex = 36
            .FieldName = "Estatus"
            .Coord_X = 5
            .Coord_Y = 215
            .Width = 112
        End With
        TemplateFields.Add(Field)
        Field = New CLS_Template_Fields
        With Field
            .Description = "EsCancelable"
            .SectionType = "E"c
            .FieldType = "TEXTO"
            .Length = 50
            .TabIndex = 40
            .FieldName = "EsCancelable"
            .Coord_X = 5
            .Coord_Y = 236
            .Width = 112
        End With
        TemplateFields.Add(Field)
        Field = New CLS_Template_Fields
        With Field
            .Description = "EstatusCancelacion"
            .SectionType = "E"c
            .FieldType = "TEXTO"
            .Length = 50
            .TabIndex = 44
            .FieldName = "EstatusCancelacion"
            .Coord_X = 5
            .Coord_Y = 257
            .Width = 112
        End With
        TemplateFields.Add(Field)
        Field = New CLS_Template_Fields
        With Field
            .Description = "Acuse"
            .SectionType = "E"c
            .FieldType = "TEXTO"
            ' The largest text length in the template, because it receives the acknowledgment XML
            ' returned by a cancellation.
            .Length = 5000
            .TabIndex = 48
            .FieldName = "Acuse"
            .Coord_X = 5
            ' Placed out of the 21-unit sequence so that it sits between Cancelado and Estatus on
            ' screen.
            .Coord_Y = 194
            .Width = 112
        End With
        TemplateFields.Add(Field)
        Field = New CLS_Template_Fields
        With Field
            .Description = "Observaciones"
            .SectionType = "E"c
            .FieldType = "TEXTO"
            ' 500 matches the limit passed to StringLimit when an error message is stored in
            ' Observaciones.
            .Length = 500
            .TabIndex = 52
            .FieldName = "Observaciones"
            .Coord_X = 5
            .Coord_Y = 278
            .Width = 112
        End With
        TemplateFields.Add(Field)
        Field = New CLS_Template_Fields
        With Field
            ' Typed CLAVE like UUID. CancelacionMasiva only lets values 01 to 04 reach the
            ' cancellation call.
            .Description = "Motivo SAT"
            .SectionType = "E"c
            .FieldType = "CLAVE"
            .Length = 500
            .TabIndex = 56
            .FieldName = "MotivoSAT"
            .Coord_X = 5
            .Coord_Y = 299
            .Width = 112
        End With
        TemplateFields.Add(Field)
        Field = New CLS_Template_Fields
        With Field
            .Description = "Folio Sustitucion"
            .SectionType = "E"c
            .FieldType = "TEXTO"
            .Length = 500
            .TabIndex = 60
            .FieldName = "FolioSustitucion"
            .Coord_X = 5
            .Coord_Y = 320
            .Width = 112
        End With
        TemplateFields.Add(Field)

        Return TemplateFields
    End Function

    Public Function GetEntityObject(Id As Integer) As CLS_ComprobantesACancelar_Info
        Try
            Return m_ComprobantesACancelar_DAL.GetEntityObject(Id)
        Catch ex As Exception
            Throw New Exception(String.Format("GetEntityObject: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' CancelacionMasiva treats a Nothing result as "not stored yet" and builds a new entity with
    ''' Id 0, which Save then inserts.
    ''' </summary>
    Public Function GetEntityObject(UUID As String) As CLS_ComprobantesACancelar_Info
        Try
            Return m_ComprobantesACancelar_DAL.GetEntityObject(UUID)
        Catch ex As Exception
            Throw New Exception(String.Format("GetEntityObject: {0}", ex.Message))
        End Try
    End Function

    Public Function GetId(UUID As String) As Integer
        Try
            Return m_ComprobantesACancelar_DAL.GetId(UUID)
        Catch ex As Exception
            Throw New Exception(String.Format("GetId: {0}", ex.Message))
        End Try
    End Function

    Public Function GetVigentes() As DataTable
        Try
            Return m_ComprobantesACancelar_DAL.GetVigentes()
        Catch ex As Exception
            Throw New Exception(String.Format("GetEntityObject: {0}", ex.Message))
        End Try
    End Function

    Public Function GetAcuses() As DataTable
        Try
            Return m_ComprobantesACancelar_DAL.GetAcuses()
        Catch ex As Exception
            Throw New Exception(String.Format("GetEntityObject: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Chooses the operation by Id: nonzero calls Update and zero calls Insert. The DAL result is
    ''' returned, and callers assign it back to Id. A Nothing argument throws inside the Try, so the
    ''' caller sees the message prefixed with "Save: ".
    ''' </summary>
    Public Function Save(EntityObject As CLS_ComprobantesACancelar_Info) As Integer
        Try
            If Not EntityObject Is Nothing Then
                With EntityObject
                    If Not .Id = 0 Then
                        Return m_ComprobantesACancelar_DAL.Update(EntityObject)
                    Else
                        Return m_ComprobantesACancelar_DAL.Insert(EntityObject)
                    End If
                End With
            Else
                Throw New Exception("No recibí el parámetro correcto para guardar los datos.")
            End If
        Catch ex As Exception
            Throw New Exception(String.Format("Save: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Raises events in this order: SHOWLOADING; then, per row, ROWUPDATE or ROWMESSAGE followed by
    ''' PROGRESS; then a final PROGRESS with "Proceso Finalizado", a 500 ms pause and FINISHED.
    ''' HIDELOADING is always raised last. If the caller cancels, CANCELLED is raised and FINISHED
    ''' is skipped, but HIDELOADING still fires from the outer Finally.
    ''' </summary>
    Public Sub CancelacionMasiva(ByVal ComprobantesList As List(Of DataRow),
                                 ByVal CallBack As CLS_BackgroundCallBack,
                                 ByVal motive As String,
                                 ByVal substitutionFolio As String)
        Try
            '*** Cargando ***
            CallBack.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "SHOWLOADING"})
            '****************

            '*** Certificado ***
            Dim GeneralConfigBAL As New CLS_GeneralConfigBAL
            ' Configuration, company, certificate and PAC settings are loaded once before the loop
            ' and reused for every row; a failure here jumps to the outer Catch and raises ERROR
            ' before any row is processed.
            Dim GeneralConfigInfo As CLS_GeneralConfigInfo = GeneralConfigBAL.LoadGeneralConfiguracion()
            '*******************

            '*** Validando Configuración Compañía ***
            Dim CompanyBAL As New CLS_CompaniaBAL
            Dim CompanyInfo As CLS_CompaniaInfo = CompanyBAL.GetCompaniaInfo
            '****************************************

            '*** Obtenemos el certificado PFX actual ***
            Dim CertificadoBAL As New CLS_CertificadoBAL
            ' Picks the certificate active at the moment the batch starts, not at each row's
            ' cancellation.
            Dim CertificateInfo As CLS_CertificadoInfo = CertificadoBAL.GetCertificadoActivo(Now)
            '*******************************************

            '*** Obtenemos la configuración del Pac de Facturas ***
            Dim ConfiguracionPACbal As New CLS_ConfiguracionPacBAL
            Dim ConfiguracionPACinfo As CLS_ConfiguracionPacInfo = ConfiguracionPACbal.GetConfiguracionPAC()
            '******************************************************

            For II As Integer = 0 To ComprobantesList.Count - 1

                '*** Verificamos si no se cancelo el proceso ***
                If CallBack.CancellationPending Then
                    ' Cancellation is checked only between rows, so a row already in progress
                    ' finishes its query and cancellation calls first.
                    CallBack.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "CANCELLED"})
                    Return
                End If
                '***********************************************

                Dim ComprobanteRow As DataRow = ComprobantesList(II)

                ' Each row has its own Try, so one bad row raises ROWMESSAGE and the loop moves on
                ' to the next.
                Try
                    ' Continue For still runs the Finally below, so skipped rows also report
                    ' PROGRESS and the counter reaches the end of the list.
                    If ComprobanteRow("IsValid") = False Then Continue For

                    '*** Verificamos y/o creamos la entidad ***
                    Dim ComprobanteACancelarInfo As CLS_ComprobantesACancelar_Info = GetEntityObject(ComprobanteRow("UUID").ToString())
                    ' A new entity keeps Id 0 until the first Save inside ConsultarComprobante
                    ' inserts it.
                    If ComprobanteACancelarInfo Is Nothing Then ComprobanteACancelarInfo = New CLS_ComprobantesACancelar_Info()
                    '******************************************

                    '*** Poblamos la Entidad ***
                    With ComprobanteACancelarInfo
                        ' CDate and CDbl parse text; a value that cannot be parsed throws and
                        ' turns the row into a ROWMESSAGE before anything is saved.
                        .FechaEmision = CDate(ComprobanteRow("FechaEmision").ToString())
                        .FechaTimbrado = CDate(ComprobanteRow("FechaTimbrado").ToString())
                        .Folio = ComprobanteRow("Folio").ToString()
                        .Serie = ComprobanteRow("Serie").ToString()
                        ' A blank issuer RFC in the row falls back to the company's own RFC.
                        .RFCEmisor = If(String.IsNullOrWhiteSpace(ComprobanteRow("RFCEmisor").ToString()), CompanyInfo.Rfc, ComprobanteRow("RFCEmisor").ToString())
                        .RFCReceptor = ComprobanteRow("RFCReceptor").ToString()
                        .UUID = ComprobanteRow("UUID").ToString()
                        .Total = CDbl(ComprobanteRow("Total").ToString())
                        .MotivoSAT = ComprobanteRow("MotivoSAT").ToString()
                        .FolioSustitucion = ComprobanteRow("FolioSustitucion").ToString()
                    End With
                    '**************************
                    If String.IsNullOrEmpty(ComprobanteACancelarInfo.MotivoSAT) Then
                        ' The batch-wide motive and substitution folio apply only to rows without
                        ' their own MotivoSAT. A row that has a motive keeps its own
                        ' FolioSustitucion, even if that is empty.
                        ComprobanteACancelarInfo.MotivoSAT = motive
                        ComprobanteACancelarInfo.FolioSustitucion = substitutionFolio
                    End If
                    ' Reduces free text to a two-digit code. For example, "2 - Con errores sin
                    ' relación" becomes "02" and "Motivo 03" becomes "03".
                    ComprobanteACancelarInfo.MotivoSAT = TryGetValidCancellationMotive(ComprobanteACancelarInfo.MotivoSAT)
                    ' Rejection happens before ConsultarComprobante runs, so a row with a bad
                    ' motive is neither queried nor saved.
                    If Not New String() {"01", "02", "03", "04"}.Contains(ComprobanteACancelarInfo.MotivoSAT) Then Throw New Exception(String.Format("Motivo de cancelación {0} no se encuentra en el catalogo, favor de ingresar un valor de 01, 02, 03 o 04 en MotivoSAT", ComprobanteACancelarInfo.MotivoSAT))

                    '*** Consulta ***
                    ConsultarComprobante(ComprobanteACancelarInfo)
                    ' ConsultarComprobante catches its own errors, so the flow reaches this test
                    ' even when the query failed. In that case Estatus keeps whatever an earlier
                    ' saved run left in it. Only a status that normalises to "VIGENTE" moves on to
                    ' cancellation.
                    If RemoveSpecialCharacters(ComprobanteACancelarInfo.Estatus.Trim().ToUpper()) = "VIGENTE" Then '*** Si logra consultar el comprobante lo intentamos cancelar, de lo contrario continuamos ***

                        '*** Cancelar ***
                        Dim EsCancelable = CLS_CancelacionCFDI.GetEnumEsCancelable(ComprobanteACancelarInfo.EsCancelable)
                        ' Only these two cancellability values lead to a cancellation request; any
                        ' other value leaves the row as queried.
                        If EsCancelable = CLS_ComprobanteInfo.eEsCancelable.Cancelable_Con_Acepatacion_Del_Receptor OrElse EsCancelable = CLS_ComprobanteInfo.eEsCancelable.Solo_Cancelable_Por_Deservasión Then
                            ' A request already "EN PROCESO" (any letter case) is not sent again;
                            ' it was already made and is awaiting its result.
                            If String.IsNullOrWhiteSpace(ComprobanteACancelarInfo.EstatusCancelacion) OrElse Not ComprobanteACancelarInfo.EstatusCancelacion.Equals("EN PROCESO", StringComparison.OrdinalIgnoreCase) Then
                                ' The motive and folio passed here are the entity's values after
                                ' normalisation, not the raw batch parameters.
                                CancelarComprobante(GeneralConfigInfo, ConfiguracionPACinfo, CertificateInfo, ComprobanteACancelarInfo, ComprobanteACancelarInfo.MotivoSAT, ComprobanteACancelarInfo.FolioSustitucion)
                            End If
                        End If
                        '****************
                    End If
                    '***************************

                    Dim updateDict As New Dictionary(Of String, Object)
                    ' Consumers of ROWUPDATE read the original row under "ROW" and the refreshed
                    ' entity under "ENTITY".
                    updateDict.Add("ROW", ComprobanteRow)
                    updateDict.Add("ENTITY", ComprobanteACancelarInfo)

                    '*** Avisamos que se actualizó el renglón ***
                    CallBack.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "ROWUPDATE", .Obj = updateDict})
                    '********************************************

                Catch ex As Exception

                    '*** Mostramos el mensaje del renglón ***
                    CallBack.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "ROWMESSAGE", .Obj = ComprobanteRow, .StrValue = ex.Message})
                Finally
                    '************************************************

                    '*** Avisamos del progreso ***
                    CallBack.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "PROGRESS", .Obj = II, .IntValue = ComprobantesList.Count})
                    '*****************************
                End Try

            Next

            '*** Finalizamos la rutina ***
            CallBack.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "PROGRESS", .MssgGral = "Proceso Finalizado"})
            '*****************************
            Threading.Thread.Sleep(500)

            '*** Cargando ***
            CallBack.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "FINISHED"})
            '****************
        Catch ex As Exception
            '*** Error ***
            CallBack.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "ERROR", .Obj = ex, .MssgError = String.Format("CancelacionMasiva: {0}", ex.Message)})
            '*************
        Finally
            '*** Cancelando ***
            CallBack.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "HIDELOADING"})
            '******************
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first run of two digits; if there is none, the first single digit padded with a
    ''' zero (for example "5" becomes "05", which the catalogue check then rejects). With no digits
    ''' at all it returns an empty string. Input of "123" yields "12". Regex.Match throws on
    ''' Nothing, which ends up as a ROWMESSAGE.
    ''' </summary>
    Public Shared Function TryGetValidCancellationMotive(motive As String) As String
        Dim motiveString = Regex.Match(motive, "\d{2}").Value
        If String.IsNullOrEmpty(motiveString) Then motiveString = Regex.Match(motive, "\d{1}").Value
        ' Only a single-digit match reaches this padding, because a two-digit match already has
        ' length 2.
        If motiveString.Length = 1 Then motiveString = String.Format("0{0}", motiveString)
        Return motiveString
    End Function

    ''' <summary>
    ''' Never throws for cancellation failures. Every error, including test mode, is written to
    ''' Observaciones and the entity is saved in Finally; only an exception from that Save escapes.
    ''' Successful results overwrite the status fields on the entity the caller passed in.
    ''' </summary>
    Public Sub CancelarComprobante(ByVal GeneralConfigInfo As CLS_GeneralConfigInfo,
                                   ByVal ConfiguracionPACinfo As CLS_ConfiguracionPacInfo,
                                   ByVal CertificateInfo As CLS_CertificadoInfo,
                                   ByRef ComprobanteACancelarInfo As CLS_ComprobantesACancelar_Info,
                                   ByVal motive As String,
                                   ByVal substitutionFolio As String)

        Dim CmdTrans As CLS_SqlCommandWithTransaction = Nothing

        ' Test mode throws before the transaction exists, so the Catch skips rollback and only
        ' records "(Modo Prueba)" in Observaciones.
        Try
            '*** Verificamos modo de Producción ***
            If Not GeneralConfigInfo.CFDIEnProduccion Then Throw New Exception("Sin respuesta de cancelación. (Modo Prueba)")
            '***************************************

            '*** Iniciamos la Transacción
            CmdTrans = New CLS_SqlCommandWithTransaction(ConnectionString)

            '***************************************
            '*** Validamos el control de Folios ***
            '***************************************

            '*** Obtenemos la serie con número 0 seleccionada inicialmente ***
            Dim SerieBAL As New CLS_SerieBAL With {.ConnectionString = Me.ConnectionString}
            ' The "CONSREC" series with number 0 is read inside the open transaction, using the
            ' same connection string as the DAL.
            Dim SerieInfo As CLS_SerieInfo = SerieBAL.GetSerieFolio("CONSREC", 0, CmdTrans, False)

            '*** La única que no se deja crear y existir es la 0 pero de todos modos validamos que no sea vaciá
            If SerieInfo Is Nothing Then Throw New Exception(String.Format("No se encontró la serie {0}.", "CONSREC"))

            '*** Obtenemos la información del Control del Folio ***
            Dim FolioControlBAL As New CLS_FoliosControlBAL With {.ConnectionString = Me.ConnectionString}
            Dim FoliosInfo As New CLS_FoliosControlInfo
            ' The folio quota check applies only to CFDI versions 3.2 and 3.3; for other versions
            ' FoliosInfo stays as a new, unchecked object.
            If GeneralConfigInfo.CFDVersion = CLS_GeneralConfigInfo.eCFDVersion.CFDI_v33_0 OrElse GeneralConfigInfo.CFDVersion = CLS_GeneralConfigInfo.eCFDVersion.CFDI_v32_0 Then
                FoliosInfo = FolioControlBAL.GetFoliosControl(CmdTrans)
                ' Uses a strict greater-than, so 100 consumed out of 100 bought passes and 101 out
                ' of 100 fails.
                If FoliosInfo Is Nothing OrElse FoliosInfo.FolioConsumidos > FoliosInfo.FoliosComprados Then Throw New Exception(String.Format("No hay folios disponibles. Favor de verificar.", "CONSREC"))
            End If

            '*** Cancelamos la Factura ***
            With ComprobanteACancelarInfo
                Dim InvoiceBAL As New CFDLib.Bussines.FacturaHandler()
                Dim InvoiceInfo As CFDLib.Bussines.FacturaHandler.CfdiStatusInfo = Nothing

                ' Both branches make the same call with the same arguments, so the PSECFDI value
                ' does not change the request here.
                Select Case GeneralConfigInfo.PSECFDI
                    Case CLS_GeneralConfigInfo.ePSECFDI.NO_DEFINIDO
                        InvoiceInfo = InvoiceBAL.InvoiceOneCancelaCFDI(GeneralConfigInfo.CFDIEnProduccion,
                                                                       ConfiguracionPACinfo.Usuario,
                                                                       ConfiguracionPACinfo.Password,
                                                                       .RFCEmisor,
                                                                       .RFCReceptor,
                                                                       .Total,
                                                                       .UUID,
                                                                       CertificateInfo.PfxFile,
                                                                       CertificateInfo.PfxPassword,
                                                                       motive,
                                                                       substitutionFolio)
                    Case Else
                        InvoiceInfo = InvoiceBAL.InvoiceOneCancelaCFDI(GeneralConfigInfo.CFDIEnProduccion,
                                                                       ConfiguracionPACinfo.Usuario,
                                                                       ConfiguracionPACinfo.Password,
                                                                       .RFCEmisor,
                                                                       .RFCReceptor,
                                                                       .Total,
                                                                       .UUID,
                                                                       CertificateInfo.PfxFile,
                                                                       CertificateInfo.PfxPassword,
                                                                       motive,
                                                                       substitutionFolio)
                End Select

                '*** Si fue posible la cancelación sobreescribimos los campos ***
                If Not InvoiceInfo Is Nothing Then
                    With ComprobanteACancelarInfo
                        ' Trimmed and upper-cased before comparing, so "Cancelado " counts as
                        ' cancelled; any other status leaves Cancelado False.
                        .Cancelado = InvoiceInfo.Estatus.Trim().ToUpper() = "CANCELADO"
                        .Estatus = InvoiceInfo.Estatus
                        .EsCancelable = InvoiceInfo.EsCancelable
                        .EstatusCancelacion = InvoiceInfo.EstatusCancelacion
                        .Acuse = InvoiceInfo.AcuseXml
                        .Observaciones = String.Format("Estatus: {0}, EsCancelable: {1} EstatusCancelación: {2}, CódigoEstatus: {3}", InvoiceInfo.Estatus, InvoiceInfo.EsCancelable, InvoiceInfo.EstatusCancelacion, InvoiceInfo.CodigoEstatus)
                    End With
                Else
                    ' A Nothing response becomes this message in Observaciones through the Catch,
                    ' and the transaction is rolled back.
                    Throw New Exception("Sin respuesta de cancelación.")
                End If
            End With
            '***********************************

            '*** Terminamos la Transacción ***
            CmdTrans.CommitTransaction()
            CmdTrans.Dispose()
            ' Clearing the variable after commit keeps the Finally from disposing it a second
            ' time.
            CmdTrans = Nothing
            '**********************************

        Catch ex As Exception
            ' The message is passed to StringLimit with 500, the Length declared for Observaciones
            ' in the template.
            If Not CmdTrans Is Nothing Then CmdTrans.RollBackTransaction()
            ComprobanteACancelarInfo.Observaciones = StringLimit(ex.Message, 500, "...")
        Finally
            If Not CmdTrans Is Nothing Then CmdTrans.Dispose()
            ' Runs on success and on failure, so the Id returned by an insert is written back onto
            ' the entity.
            ComprobanteACancelarInfo.Id = Save(ComprobanteACancelarInfo)
        End Try
    End Sub

    ''' <summary>
    ''' Asks CLS_ComprobanteBAL.GetCfdiStatus using issuer RFC, receiver RFC, total and UUID. On
    ''' success it overwrites Observaciones, Cancelado, Estatus, EsCancelable and
    ''' EstatusCancelacion. A Nothing reply or any error only replaces Observaciones, and the entity
    ''' is saved in every case.
    ''' </summary>
    Public Sub ConsultarComprobante(ByRef ComprobanteAConsultarInfo As CLS_ComprobantesACancelar_Info)

        Try
            With ComprobanteAConsultarInfo
                Dim Estatus As CLS_CfdiStatusInfo = CLS_ComprobanteBAL.GetCfdiStatus(.RFCEmisor, .RFCReceptor, .Total, .UUID)

                '*** Si fue posible obtener parámetros sobreescribimos los campos ***
                If Not Estatus Is Nothing Then
                    ' Observaciones is built before the other fields are set, so a later failure
                    ' on Estado.Trim would leave the new text in place while the status fields
                    ' keep their earlier values.
                    .Observaciones = String.Format("Estatus: {0}, EsCancelable: {1}, EstatusCancelación: {2}, CódigoEstatus: {3}", Estatus.Estado, Estatus.EsCancelable, Estatus.EstatusCancelacion, Estatus.CodigoEstatus)
                    .Cancelado = Estatus.Estado.Trim().ToUpper() = "CANCELADO"
                    .Estatus = Estatus.Estado
                    .EsCancelable = Estatus.EsCancelable
                    .EstatusCancelacion = Estatus.EstatusCancelacion
                Else
                    Throw New Exception("No fue posible obtener una respuesta.")
                End If
            End With
        Catch ex As Exception
            ComprobanteAConsultarInfo.Observaciones = StringLimit(ex.Message, 500, "...")

        Finally
            ComprobanteAConsultarInfo.Id = Save(ComprobanteAConsultarInfo)

        End Try
    End Sub
    ''' <summary>
    ''' True when at least one "eFactCancelacion" record with NUM_DOC&gt;0, Tipo 1 and
    ''' EstatusCancelacion 6 still has no fechaSolicitudCancelacion; the same Tipo and status filter
    ''' is used in ActualizaCancelacionesPendientes.
    ''' </summary>
    Public Function ComprobantesACancelarSinFechaDeSolicitudDeCancelacion() As Boolean
        Dim bpComprobantesSinFechaCancelacion As CLS_BookDataset = New CLS_BookDataset("eFactCancelacion", " NUM_DOC>0 and Tipo = 1 and EstatusCancelacion = 6 and fechaSolicitudCancelacion is null ")
        If bpComprobantesSinFechaCancelacion.HeaderTable.Rows.Count > 0 Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Expects columns FolioFiscal, FechaSolicitudAceptacionoRechazo, FechadeEmision, RFCEmisor,
    ''' RazonSocialdelEmisor, RFCReceptor, RazonSocialdelReceptor, Total, MotivoCancelacion and
    ''' FolioSustitucion. It works in two passes: first it saves a new cancellation record for each
    ''' UUID missing from the book, then it reloads the book and fills or overwrites fields on each
    ''' matching row.
    ''' </summary>
    Public Sub ActualizaCancelacionesPendientes(ByVal dtCanPen As DataTable)

        Try
            ' Loaded once before any inserts and used only to test whether a UUID already exists.
            Dim bp As New CLS_BookDataset("eFactCancelacion", String.Format(" NUM_DOC>0 and Tipo = {0}  And EstatusCancelacion = {1}", 1, 6))
            Dim CancelacionBAL As New CLS_FacturasCancelacion_BAL
            Dim fecha As Date
            ' Formatting and re-parsing drops fractions of a second, so 10:15:30.789 becomes
            ' 10:15:30. Every detail row in this call gets the same timestamp.
            fecha = CDate(Now.ToString("yyyy-MM-dd HH:mm:ss"))

            For Each dtRow As DataRow In dtCanPen.Rows
                ' Zero matches means the UUID is not yet in the book and a new record is built.
                ' Any match at all skips creation.
                Dim drComp() As DataRow = bp.HeaderTable.Select(String.Format("UUID='{0}'", dtRow("FolioFiscal").ToString()))
                If drComp.Length = 0 Then
                    Dim Cancelacion As New CLS_FacturasCancelacion_Info()
                    With Cancelacion
                        .Tipo = CLS_FacturasCancelacion_Info.eTipoCancelacion.Cancelacion
                        .UUID = dtRow("FolioFiscal")
                        ' The dates are set only while still at or before 1/1/1900, the state of a
                        ' freshly created info object.
                        If (.FechaSolicitud <= #1/1/1900#) Then
                            .FechaSolicitud = Convert.ToDateTime(dtRow("FechaSolicitudAceptacionoRechazo").ToString())
                        End If
                        If (.FechaEmision <= #1/1/1900#) Then
                            .FechaEmision = Convert.ToDateTime(dtRow("FechadeEmision").ToString())
                        End If

                        If (.FechaSolicitudCancelacion <= #1/1/1900#) Then
                            .FechaSolicitudCancelacion = Convert.ToDateTime(dtRow("FechaSolicitudAceptacionoRechazo").ToString())
                        End If
                        If (.FechaSolicitud <= #1/1/1900#) Then
                            .FechaSolicitud = Convert.ToDateTime(dtRow("FechaSolicitudAceptacionoRechazo").ToString())
                        End If

                        .EstatusCancelacion = CLS_ComprobanteInfo.eEstatusCancelacion.enProceso
                        .RFCEmisor = If(dtRow("RFCEmisor") = "", "", dtRow("RFCEmisor"))
                        .EmisorRazonSocial = If(dtRow("RazonSocialdelEmisor") = "", "", dtRow("RazonSocialdelEmisor"))
                        .RFCReceptor = If(dtRow("RFCReceptor") = "", "", dtRow("RFCReceptor"))
                        .ReceptorRazonSocial = If(dtRow("RazonSocialdelReceptor") = "", "", dtRow("RazonSocialdelReceptor"))
                        ' The "$" is stripped before conversion; for example "$1,234.50" becomes
                        ' 1234.5 under a culture that uses comma grouping and a dot decimal.
                        .Total = Convert.ToDouble(dtRow("Total").ToString().Replace("$", ""))
                        .MotivoSAT = dtRow("MotivoCancelacion")
                        ' FolioSustitucion is left at its default when the source cell is DBNull.
                        If dtRow("FolioSustitucion") IsNot DBNull.Value Then .FolioSustitucion = dtRow("FolioSustitucion")
                    End With

                    ' Each created record gets one detail entry stamped with the current user's
                    ' login, an empty serie, folio number 0 and PSECFDI -1.
                    Dim s1 As New CLS_FacturasCancelacion_Info.DetailsInfo
                    With s1
                        .FechaConsulta_ = fecha
                        .Usuario_ = gUsuario.Login
                        .UUID_ = Cancelacion.UUID
                        .FolioSerie_ = ""
                        .FolioNumber_ = 0
                        .PSECFDI_ = -1
                    End With

                    ' A new info object may have no Details list, so one is created before the
                    ' entry is added.
                    If Cancelacion.Details Is Nothing Then
                        Cancelacion.Details = New List(Of CLS_FacturasCancelacion_Info.DetailsInfo)
                    End If
                    Cancelacion.Details.Add(s1)
                    CancelacionBAL.Save(Cancelacion)
                End If
            Next

            ' Reloaded after the inserts so that records saved in the first pass are also updated
            ' in the second.
            Dim bp2 As New CLS_BookDataset("eFactCancelacion", String.Format(" NUM_DOC>0 and Tipo = {0}  And EstatusCancelacion = {1}", 1, 6))
            For Each item As DataRow In bp2.HeaderTable.Rows
                ' Only the first matching pending row is used if a FolioFiscal appears more than
                ' once.
                Dim DrArray() As DataRow = dtCanPen.Select(String.Format("FolioFiscal='{0}'", item("UUID").ToString()))

                If DrArray.Length >= 1 Then
                    ' Total is overwritten only when the source has a value; both dates, the
                    ' motive and the substitution folio are always overwritten.
                    If Not String.IsNullOrWhiteSpace(DrArray(0)("Total").ToString()) Then item("Total") = Convert.ToDouble(DrArray(0)("Total").ToString().Replace("$", ""))
                    ' Dates are stored as "yyyy-MM-dd HH:mm:ss" text in the row rather than as
                    ' Date values.
                    item("FechaSolicitudCancelacion") = Convert.ToDateTime(DrArray(0)("FechaSolicitudAceptacionoRechazo").ToString()).ToString("yyyy-MM-dd HH:mm:ss")
                    item("FechaSolicitud") = Convert.ToDateTime(DrArray(0)("FechaSolicitudAceptacionoRechazo").ToString()).ToString("yyyy-MM-dd HH:mm:ss")
                    item("MotivoSAT") = DrArray(0)("MotivoCancelacion")
                    item("FolioSustitucion") = DrArray(0)("FolioSustitucion")

                    ' Identity fields are filled only where the book row is empty, so values
                    ' already stored are never replaced.
                    If String.IsNullOrEmpty(item("RFCEmisor").ToString()) Then item("RFCEmisor") = DrArray(0)("RFCEmisor")
                    If String.IsNullOrEmpty(item("EmisorRazonSocial").ToString()) Then item("EmisorRazonSocial") = DrArray(0)("RazonSocialdelEmisor")
                    If String.IsNullOrEmpty(item("FechaEmision").ToString) Then item("FechaEmision") = CDate(DrArray(0)("FechadeEmision").ToString)
                    If String.IsNullOrEmpty(item("RFCReceptor").ToString()) Then item("RFCReceptor") = DrArray(0)("RFCReceptor")
                    If String.IsNullOrEmpty(item("ReceptorRazonSocial").ToString()) Then item("ReceptorRazonSocial") = DrArray(0)("RazonSocialdelReceptor")


                End If
            Next
            ' A single Update persists every row edited in this loop.
            bp2.Update()


        Catch ex As Exception
            ' Any failure in either pass is rethrown with the method name as a prefix, and records
            ' already saved in the first pass stay saved.
            Throw New Exception("ActualizaCancelacionesPendientes: " & ex.Message)
        End Try


    End Sub
#End Region

End Class
End Namespace
