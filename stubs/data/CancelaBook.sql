-- Schema of the stand-in book database (eBook): the book catalogue dbCONF_BLOQ and each book's tables.
CREATE TABLE dbCONF_BLOQ (CVE_BLOQ INTEGER PRIMARY KEY, DES_BLOQ TEXT NOT NULL UNIQUE COLLATE NOCASE, TABLA_ENC TEXT, TABLA_DET TEXT, FOL_ACT INTEGER NOT NULL DEFAULT 1);
CREATE TABLE gMaestraSAT (Num_doc INTEGER PRIMARY KEY, CVE_ENC INTEGER, USUARIO TEXT, IdPDFSAT INTEGER, AgrupacionIdSAT INTEGER, AnioSAT INTEGER, MesSAT TEXT, CanceladoSAT INTEGER, FechaTimbradoSAT DATETIME, FechaFacturacionSAT DATETIME, OrigenSAT TEXT, UUIDSAT TEXT, SerieSAT TEXT, FolioSAT TEXT, RFCEmisorSAT TEXT, RFCReceptorSAT TEXT, RazonSocialEmisorSAT TEXT, RazonSocialReceptorSAT TEXT, SubtotalSAT FLOAT, IvaSAT FLOAT, TotalSAT FLOAT, TipoComprobanteSAT TEXT, MonedaSAT TEXT, TipoCambioSAT FLOAT, InformacionSAT TEXT, IsValidSAT INTEGER, ClaveNominaSAT TEXT, TipoNominaSAT TEXT, PeriodicidadPagoSAT TEXT, FechaPagoSAT DATETIME, PolizaGeneradaSAT INTEGER, FechaGeneracionPolizaSAT DATETIME, CanceladoContabilizadoSAT INTEGER, AcuseCanceladoSAT TEXT, DescuentoSAT FLOAT, ISHPorcentajeSAT FLOAT, ISHImporteSAT FLOAT, VersionSAT TEXT, FormaDePagoSAT TEXT, MetodoDePagoSAT TEXT, EstatusSAT TEXT, FechaIniSAT TEXT, FechaCancelacionSAT DATETIME, FechaCambioEstatusSAT DATETIME, MontoPagoSAT FLOAT, LugarExpedicionSAT TEXT, ObservacionesSAT1 TEXT, ObservacionesSAT2 TEXT, ObservacionesSAT3 TEXT, ObservacionesSAT4 TEXT, ObservacionesSAT5 TEXT);
INSERT INTO dbCONF_BLOQ (DES_BLOQ, TABLA_ENC, TABLA_DET) VALUES ('gMaestraSAT', 'gMaestraSAT', NULL);
CREATE TABLE gMaestra (NUM_DOC INTEGER PRIMARY KEY, CVE_ENC INTEGER, USUARIO TEXT, IdPDF INTEGER, AgrupacionId INTEGER, Anio INTEGER, Mes TEXT, Cancelado INTEGER, FechaTimbrado DATETIME, FechaFacturacion DATETIME, Origen TEXT, UUID TEXT, Serie TEXT, Folio TEXT, RFCEmisor TEXT, RFCReceptor TEXT, RazonSocialEmisor TEXT, RazonSocialReceptor TEXT, Subtotal FLOAT, Iva FLOAT, Total FLOAT, TipoComprobante TEXT, Moneda TEXT, TipoCambio FLOAT, Informacion TEXT, IsValid INTEGER, ClaveNomina TEXT, TipoNomina TEXT, PeriodicidadPago TEXT, FechaPago DATETIME, PolizaGenerada INTEGER, FechaGeneracionPoliza DATETIME, CanceladoContabilizado INTEGER, AcuseCancelado TEXT, Descuento FLOAT, ISHPorcentaje FLOAT, ISHImporte FLOAT, VersionCFDI TEXT, FormaDePago TEXT, MetodoDePago TEXT, EstatusSAT TEXT, FechaIniSAT TEXT, FechaCancelacion DATETIME, FechaCambioEstatus DATETIME, MontoPago FLOAT, LugarExpedicion TEXT, Observaciones1 TEXT, Observaciones2 TEXT, Observaciones3 TEXT, Observaciones4 TEXT, Observaciones5 TEXT);
INSERT INTO dbCONF_BLOQ (DES_BLOQ, TABLA_ENC, TABLA_DET) VALUES ('gMaestra', 'gMaestra', NULL);
CREATE TABLE gComprobanteSATENC (NUM_DOC INTEGER PRIMARY KEY, CVE_ENC INTEGER, USUARIO TEXT, IdgMaestraSAT INTEGER, TipoDeComprobanteSAT TEXT, CfdiRelacionadoUUIDSAT TEXT, CfdiRelacionadoTipoRelacionSAT TEXT);
INSERT INTO dbCONF_BLOQ (DES_BLOQ, TABLA_ENC, TABLA_DET) VALUES ('gComprobanteSATENC', 'gComprobanteSATENC', NULL);
CREATE TABLE gComprobanteEnc (NUM_DOC INTEGER PRIMARY KEY, CVE_ENC INTEGER, USUARIO TEXT, IdgMaestra INTEGER, TipoDeComprobante TEXT, UUID TEXT, FechaTimbrado DATETIME, CfdiRelacionadoUUID TEXT, CfdiRelacionadoTipoRelacion TEXT);
INSERT INTO dbCONF_BLOQ (DES_BLOQ, TABLA_ENC, TABLA_DET) VALUES ('gComprobanteEnc', 'gComprobanteEnc', NULL);
CREATE TABLE eFactCancelacion (NUM_DOC INTEGER PRIMARY KEY, CVE_ENC INTEGER, USUARIO TEXT, Tipo INTEGER, RFCEmisor TEXT, RFCReceptor TEXT, EmailEmisor TEXT, EmailReceptor TEXT, UUID TEXT, FolioSerie TEXT, FolioNumber TEXT, TipoComprobante TEXT, FechaEmision DATETIME, Total FLOAT, EstatusCancelacion INTEGER, FechaCancelacion DATETIME, FechaSolicitud DATETIME, FechaSolicitudCancelacion DATETIME, ComprobanteBookId INTEGER, ComprobanteId INTEGER, OperacionBookId INTEGER, OperacionId INTEGER, EmisorRazonSocial TEXT, ReceptorRazonSocial TEXT, MotivoCancelacion TEXT, Estatus TEXT, UsuarioEstatus TEXT, FolioCancelacionERP TEXT, MotivoCancelacionERP TEXT, MotivoCancelacionSAT TEXT, UUIDSustitucionSAT TEXT, AcuseCancelacionSolicitud TEXT, AcuseCancelacionFinal TEXT, MotivoSAT TEXT, FolioSustitucion TEXT);
CREATE TABLE eFactCancelacion_DET (idDet INTEGER PRIMARY KEY, NUM_DOC INTEGER, FechaConsulta_ DATETIME, Usuario_ TEXT, FolioNumber_ TEXT, FolioSerie_ TEXT, UUID_ TEXT, PSECFDI_ INTEGER);
INSERT INTO dbCONF_BLOQ (DES_BLOQ, TABLA_ENC, TABLA_DET) VALUES ('eFactCancelacion', 'eFactCancelacion', 'eFactCancelacion_DET');
-- part 001: what the invoice and cancellation screens read beyond the other parts (stand-ins of AuditaNET, Guardata, eBook, Estuder and Facturak)
ALTER TABLE gMaestra ADD COLUMN XML TEXT;
ALTER TABLE gMaestraSAT ADD COLUMN XMLSAT TEXT;
ALTER TABLE gComprobanteEnc ADD COLUMN SelloCFD TEXT;
ALTER TABLE gComprobanteSATENC ADD COLUMN SelloCFDSAT TEXT;
CREATE TABLE IF NOT EXISTS GuardataGeneralConfig (ImportSource INTEGER);
CREATE TABLE IF NOT EXISTS AuditaNETGeneralConfig (FormatOutputName TEXT);
CREATE TABLE IF NOT EXISTS Bitacora (Id INTEGER PRIMARY KEY, Fecha DATETIME, Usuario TEXT, Modulo TEXT, Titulo TEXT, Archivo TEXT, Detalle TEXT, IdDocumento INTEGER, Resultado TEXT, Origen TEXT, Observaciones TEXT);
CREATE TABLE IF NOT EXISTS dbREPORTS (Id INTEGER PRIMARY KEY, Name TEXT, ProcedureName TEXT, RptFile TEXT);
INSERT INTO dbREPORTS (Name, RptFile) VALUES ('GetComprobantesSAT', 'GetComprobantesSAT.rpt'), ('GetRecibosSAT', 'GetRecibosSAT.rpt'), ('AuditaNET_GetGenericPayments', 'AuditaNET_GetGenericPayments.rpt'), ('Formato Facturak', 'FormatoFacturak.rpt'), ('Formato ValidaNet', 'FormatoValidaNet.rpt'), ('Formato Guardata', 'FormatoGuardata.rpt'), ('Formato AuditaNet', 'FormatoAuditaNet.rpt'), ('Formato Facturak_Cancelaciones', 'FormatoFacturak.rpt');
CREATE TABLE IF NOT EXISTS QRCodes (TipoId INTEGER, DocumentoId INTEGER, Version TEXT, Texto TEXT);
CREATE TABLE IF NOT EXISTS FileAttach (ID INTEGER PRIMARY KEY, NOMBRE TEXT, DATOS BLOB);
CREATE TABLE IF NOT EXISTS AuditaNETPermisos (LOGIN TEXT, PERMISO INTEGER, PERMITIDO INTEGER);
INSERT INTO AuditaNETPermisos (LOGIN, PERMISO, PERMITIDO) VALUES ('admin', 0, 1);
CREATE TABLE IF NOT EXISTS dbAYUDAS (ID INTEGER PRIMARY KEY, DESCRIPCION TEXT, CONSULTA TEXT, CAMPO_CLAVE TEXT);
INSERT INTO dbAYUDAS (DESCRIPCION, CONSULTA, CAMPO_CLAVE) VALUES ('AYUDA-MotivoCancelacionCFDIv4', 'SELECT Clave, Descripcion FROM MotivoCancelacion WHERE NUM_DOC > 0 ORDER BY Clave', 'Clave');
CREATE TABLE IF NOT EXISTS EstuderConfig (SmtpLogin TEXT);
CREATE TABLE IF NOT EXISTS PacCredentials (PSECFDI INTEGER, Username TEXT, Password TEXT);
CREATE TABLE IF NOT EXISTS Proveedores (Rfc TEXT PRIMARY KEY, Nombre TEXT, Email TEXT);
-- part 003: the SAT and PAC stand-in (each CFDI's status), file fields of eBook books, mail templates, and the books of the cancellation module and of Facturak's configuration
CREATE TABLE IF NOT EXISTS SATCfdiStatus (UUID TEXT PRIMARY KEY, RFCEmisor TEXT, RFCReceptor TEXT, Total FLOAT, Estado TEXT, EsCancelable TEXT, EstatusCancelacion TEXT);
CREATE TABLE IF NOT EXISTS dbFILEATTACH (CVE_BLOQ INTEGER, SECCION TEXT, NUM_DOC INTEGER, CAMPO TEXT, NOMBRE TEXT, DATOS BLOB);
CREATE TABLE IF NOT EXISTS dbMAILTEMPLATES (Name TEXT PRIMARY KEY, Subject TEXT, Body TEXT);
CREATE TABLE IF NOT EXISTS dbREPORTS (Id INTEGER PRIMARY KEY, Name TEXT, ProcedureName TEXT, RptFile TEXT);
CREATE TABLE ComprobantesACancelar (NUM_DOC INTEGER PRIMARY KEY, CVE_ENC INTEGER, USUARIO TEXT, FHA_ALTA DATETIME, FechaEmision DATETIME, FechaTimbrado DATETIME, Serie TEXT, Folio TEXT, RFCEmisor TEXT, RFCReceptor TEXT, UUID TEXT, Total FLOAT, Cancelado BIT, Estatus TEXT, EsCancelable TEXT, EstatusCancelacion TEXT, Acuse TEXT, Observaciones TEXT, MotivoSAT TEXT, FolioSustitucion TEXT);
CREATE TABLE SupportDocument (NUM_DOC INTEGER PRIMARY KEY, CVE_ENC INTEGER, USUARIO TEXT, FHA_ALTA DATETIME, UUID TEXT, Document TEXT, Description TEXT);
CREATE TABLE Aud_FielTemporal (NUM_DOC INTEGER PRIMARY KEY, CVE_ENC INTEGER, USUARIO TEXT, FHA_ALTA DATETIME, RFC TEXT, ClavePrivada TEXT, RutaCertificado TEXT, RutaKey TEXT);
CREATE TABLE GeneralConfig (NUM_DOC INTEGER PRIMARY KEY, CVE_ENC INTEGER, USUARIO TEXT, FHA_ALTA DATETIME, CFDIEnProduccion BIT, CFDVersion INTEGER, PSECFDI INTEGER);
CREATE TABLE ConfiguracionPac (NUM_DOC INTEGER PRIMARY KEY, CVE_ENC INTEGER, USUARIO TEXT, FHA_ALTA DATETIME, UsuarioPAC TEXT, PasswordPAC TEXT);
CREATE TABLE Certificados (NUM_DOC INTEGER PRIMARY KEY, CVE_ENC INTEGER, USUARIO TEXT, FHA_ALTA DATETIME, PfxFile TEXT, PfxPassword TEXT, FechaInicial DATETIME, FechaFinal DATETIME);
CREATE TABLE Series (NUM_DOC INTEGER PRIMARY KEY, CVE_ENC INTEGER, USUARIO TEXT, FHA_ALTA DATETIME, Serie TEXT, Folio INTEGER, Descripcion TEXT);
CREATE TABLE FoliosControl (NUM_DOC INTEGER PRIMARY KEY, CVE_ENC INTEGER, USUARIO TEXT, FHA_ALTA DATETIME, FoliosComprados INTEGER, FolioConsumidos INTEGER);
CREATE TABLE Compania (NUM_DOC INTEGER PRIMARY KEY, CVE_ENC INTEGER, USUARIO TEXT, FHA_ALTA DATETIME, Rfc TEXT, RazonSocial TEXT);
INSERT INTO dbCONF_BLOQ (DES_BLOQ, TABLA_ENC) VALUES ('ComprobantesACancelar', 'ComprobantesACancelar'), ('SupportDocument', 'SupportDocument'), ('Aud_FielTemporal', 'Aud_FielTemporal'), ('GeneralConfig', 'GeneralConfig'), ('ConfiguracionPac', 'ConfiguracionPac'), ('Certificados', 'Certificados'), ('Series', 'Series'), ('FoliosControl', 'FoliosControl'), ('Compania', 'Compania');
-- part 002: the books of the user classifications (option B) and of the custom web services (WSCP), as CHK creates them, and the company's data under the book name option E opens (eFact_CompanyInfo, over table Compania)
CREATE TABLE IF NOT EXISTS ClasificacionUsuario (NUM_DOC INTEGER PRIMARY KEY, CVE_ENC INTEGER, USUARIO NVARCHAR(50), FHA_ALTA DATETIME, Clave TEXT, Clasificacion TEXT);
CREATE TABLE IF NOT EXISTS ClasificacionUsuario_DET (idDet INTEGER PRIMARY KEY, NUM_DOC INTEGER, Usuario_ TEXT);
CREATE TABLE IF NOT EXISTS WebServiceConfig (NUM_DOC INTEGER PRIMARY KEY, CVE_ENC INTEGER, USUARIO NVARCHAR(50), FHA_ALTA DATETIME, Clave TEXT, Url TEXT);
INSERT INTO dbCONF_BLOQ (DES_BLOQ, TABLA_ENC, TABLA_DET) VALUES ('ClasificacionUsuario', 'ClasificacionUsuario', 'ClasificacionUsuario_DET'), ('WebServiceConfig', 'WebServiceConfig', NULL), ('eFact_CompanyInfo', 'Compania', NULL);
-- the sample company (book Compania, also opened by option E as eFact_CompanyInfo): the screens map invoices to projects by its RFC
INSERT INTO Compania (NUM_DOC, CVE_ENC, USUARIO, Rfc, RazonSocial) VALUES (1, 1, 'admin', 'EKU9003173C9', 'Empresa de Ejemplo');
UPDATE dbCONF_BLOQ SET FOL_ACT = 2 WHERE DES_BLOQ IN ('Compania', 'eFact_CompanyInfo');
-- the CFDI stores of Facturak (eFact_Comprobantes) and ValidaNet (eFact_ReceivedCFD) as the stand-ins read them: MOD_Funciones (UUID, XML, AcuseCancelado) and the received CFDIs
CREATE TABLE eFact_Comprobantes (NUM_DOC INTEGER PRIMARY KEY, CVE_ENC INTEGER, USUARIO TEXT, FHA_ALTA DATETIME, UUID TEXT, XML TEXT, AcuseCancelado TEXT);
CREATE TABLE eFact_ReceivedCFD (NUM_DOC INTEGER PRIMARY KEY, CVE_ENC INTEGER, USUARIO TEXT, FHA_ALTA DATETIME, UUID TEXT, XML TEXT, AcuseCancelado TEXT, EmisorRFC TEXT, ReceptorRfc TEXT, EmisorName TEXT, ReceptorName TEXT, FolioSeries TEXT, FolioNumber TEXT, Total FLOAT, InvoiceDate DATETIME, OperationType INTEGER, ComprobanteBookId INTEGER, OperationId INTEGER, OperationBookId INTEGER);
INSERT INTO dbCONF_BLOQ (DES_BLOQ, TABLA_ENC) VALUES ('eFact_Comprobantes', 'eFact_Comprobantes'), ('eFact_ReceivedCFD', 'eFact_ReceivedCFD');
