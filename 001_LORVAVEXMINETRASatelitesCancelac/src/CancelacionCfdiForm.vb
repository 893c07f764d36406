' Declares the fields of a ribbon form derived from eBookGeneralRibbonForm: DevExpress grid
' columns and in-cell editors, standalone month, year and search controls, and references to
' business-layer objects, entity field-name holders, a background callback, a loading splash and
' report info. There is no logic here. Because the class is Partial, every field is state shared
' with the rest of the class. Each reference stays Nothing until code assigns it.
Imports LORVAVEX.MINETRA.WinForms.Common
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class CancelacionCfdiForm
    Inherits LORVAVEX.MINETRA.WinForms.eBookGeneralRibbonForm

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Friend WithEvents lets any code in the assembly reach these controls and lets methods of
    ''' this class handle their events through Handles clauses. Assigning a new instance to one of
    ''' these fields moves those handlers from the old instance to the new one.
    ''' </summary>
    Friend WithEvents AgrupacionRepositoryItemLookUpEdit As DevExpress.XtraEditors.Repository.RepositoryItemLookUpEdit
    Friend WithEvents TipoComprobanteGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents RazonSocialEmisorGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents RazonSocialReceptorGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents UUIDGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents SubTotalGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents IvaGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents MonedaGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents IsCancelledGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents MessageGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents RepositoryItemMemoEdit1 As DevExpress.XtraEditors.Repository.RepositoryItemMemoEdit
    Friend WithEvents IsValidGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents IsValidRepositoryItemCheckEdit As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents TipoNominaGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents PeriodicidadGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents PolizaGeneradaGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents PolizaGeneradaRepositoryItemCheckEdit As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents ImporteISHGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents VersionGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents FormaDePagoGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents MetodoDePagoGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    ''' <summary>
    ''' The combo box, spin edit, labels and button are real controls on the form. The repository
    ''' items above are different: they only describe how grid cells are edited.
    ''' </summary>
    Friend WithEvents MonthComboBoxEdit As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents LabelControl2 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl1 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents SearchSimpleButton As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents AnioSpinEdit As DevExpress.XtraEditors.SpinEdit
    Friend WithEvents SATGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents EmpresaGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents SATRepositoryItemCheckEdit As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents EmpresaRepositoryItemCheckEdit As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents SATPagoGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents EmpresaPagoGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents SATNCGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents EmpresaNCGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents NCSATRepositoryItemCheckEdit As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit

    ''' <summary>
    ''' These are two separate fields of the same business-layer type. Each must be assigned on its
    ''' own, and setting one never fills the other.
    ''' </summary>
    Private m_gMaestraBAL As CLS_gMaestraBAL
    Private m_gmaestraGuardataBAL As CLS_gMaestraBAL

    Private PagosBAL As CLS_ComplementosPagosBAL

    Private TempGridCheckMarkSelection As GridCheckBoxRowSelector

    Private FieldsMaestra As CLS_gMaestraInfo.FieldNames
    Private FieldsPago As CLS_Pago.FieldNames
    Private FieldsDocto As CLS_DoctoRelacionado.FieldNames
    Private FieldsComprobante As CLS_gComprobanteInfo.FieldNames

    Private CallBack As LORVAVEX.PROCNASA.BackgroundTask.CLS_BackgroundCallBack
    Private LoadingSplash As LORVAVEX.PROCNASA.Controls.CTRL_LoadingSplash

    ''' <summary>
    ''' Both types are named CLS_gMaestraSAT_BAL but live in different namespaces, so each field
    ''' spells out its full namespace. The two field names differ only by an underscore, so confirm
    ''' which instance a change is meant to affect.
    ''' </summary>
    Private gMaestraSATBAL As LORVAVEX.MINETRA.Satelites.AuditaNET.Core.BusinessLayer.CLS_gMaestraSAT_BAL
    Private gMaestraSAT_BAL As LORVAVEX.MINETRA.Satelites.Cancelaciones.Core.BusinessLayer.CLS_gMaestraSAT_BAL

    ''' <summary>
    ''' This field is written with its full namespace, which none of the Imports at the top of the
    ''' file cover.
    ''' </summary>
    Private ReportInfo As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportInfo

End Class
