' Holds the controls and state of a ribbon form derived from eBookGeneralRibbonForm: ribbon
' buttons and groups, one grid control with two grid views and their columns, check-box editors,
' and a layout that places a grid and a label. No logic runs here. The form keeps two pieces of
' state: a settable TipoPendiente value, and a list of UUID strings that is exposed read-only.
' Each Friend WithEvents field can be the target of a Handles clause anywhere in this partial
' class, and any code in the same assembly can reach it.
Imports LORVAVEX.MINETRA.Satelites.Facturak.EntityObjects

Partial Public Class CancelacionResponseForm
    Inherits LORVAVEX.MINETRA.WinForms.eBookGeneralRibbonForm

    ''' <summary>
    ''' Because the field is WithEvents, a Handles clause can bind to its events, and assigning a
    ''' new object to the field moves those bindings to the new object.
    ''' </summary>
    Friend WithEvents RibbonPage1 As DevExpress.XtraBars.Ribbon.RibbonPage
    Friend WithEvents VerXmlBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents AceptarCancelacionBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents RechazarCancelacionBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BuscarBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents HerramientasRibbonPageGroup As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents ConsultarPendientesBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents EmailReceptorGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents EmailEmisorGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents VerAcuseXmlBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents GeneralRibbonPageGroup As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents RespuestaRibbonPageGroup As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents VerPDFBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents RibbonPageGroup1 As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents BarSubItem1 As DevExpress.XtraBars.BarSubItem
    Friend WithEvents LargeImageCollection As DevExpress.Utils.ImageCollection
    Friend WithEvents LayoutControl1 As DevExpress.XtraLayout.LayoutControl
    Friend WithEvents LabelControlConsulta As DevExpress.XtraEditors.LabelControl
    Friend WithEvents FacturasGridControl As DevExpress.XtraGrid.GridControl
    ''' <summary>
    ''' FacturasGridControl is the only grid control field, yet two GridView fields are declared;
    ''' the c-prefixed columns are grouped with FoliosConsumidosGridView and the others with
    ''' FacturasGridView.
    ''' </summary>
    Friend WithEvents FoliosConsumidosGridView As DevExpress.XtraGrid.Views.Grid.GridView
    Friend WithEvents cFechaConsultaGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents cUsuarioGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents cFolioSerieGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents cFolioNumberGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents cUUIDGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents cPSECFDIGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents FacturasGridView As DevExpress.XtraGrid.Views.Grid.GridView
    Friend WithEvents TipoCancelacionGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents FechaEmisionGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents FolioSerieGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents FolioNumberGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents TipoComprobanteGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents RFCEmisorGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents EmisorRazonSocialGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents RFCReceptorGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents ReceptorRazonSocialGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents UUIDGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents TotalGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents FechaSolicitudGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents FechaCancelacionGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents EstatusCancelacionGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents EstatusGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents OperacionIdGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents OperacionBookIdGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents ComprobanteIdGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents ComprobanteBookIdGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents MensajeGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents EnProduccionGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    ''' <summary>
    ''' A RepositoryItemCheckEdit is an in-place editor that grid columns refer to, so one instance
    ''' can draw check boxes in more than one column.
    ''' </summary>
    Friend WithEvents EnProduccionRepositoryItemCheckEdit As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents IsCancelledRepositoryItemCheckEdit As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents RepositoryItemCheckEdit1 As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    ''' <summary>
    ''' LayoutControl1 sizes and positions the controls wrapped by the layout items, and this group
    ''' holds those items.
    ''' </summary>
    Friend WithEvents LayoutControlGroup1 As DevExpress.XtraLayout.LayoutControlGroup
    Friend WithEvents LayoutControlItem1 As DevExpress.XtraLayout.LayoutControlItem
    Friend WithEvents LayoutControlItem2 As DevExpress.XtraLayout.LayoutControlItem
    Friend WithEvents ExportarExcelBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents AcuseCancelacionPDFBarButtonItem As DevExpress.XtraBars.BarButtonItem

    ''' <summary>
    ''' Can be set from outside the form. Until it is set, it holds the zero value of
    ''' eTipoCancelacion, as any enum field does by default.
    ''' </summary>
    Public Property TipoPendiente As CLS_FacturasCancelacion_Info.eTipoCancelacion

    ''' <summary>
    ''' Última lista de UUIDs consultados
    ''' </summary>
    Private m_LastConsultedUUIDs As List(Of String)

    ''' <summary>
    ''' Offers no setter, but callers get the same List instance as the field holds, so they can
    ''' still add or remove UUIDs and the form sees the change.
    ''' </summary>
    Public ReadOnly Property LastConsultedUUIDs As List(Of String)
        Get
            ' Returns Nothing until m_LastConsultedUUIDs has been assigned, so callers must check
            ' for Nothing before enumerating.
            Return m_LastConsultedUUIDs
        End Get
    End Property

End Class
