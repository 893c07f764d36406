Partial Public Class CancelacionCfdiForm
    Inherits Global.LORVAVEX.MINETRA.WinForms.eBookGeneralRibbonForm

    '''<summary>
    '''Required method for Designer support - do not modify
    '''the contents of this method with the code editor.
    '''</summary>
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(CancelacionCfdiForm))
        Dim GridLevelNode1 As DevExpress.XtraGrid.GridLevelNode = New DevExpress.XtraGrid.GridLevelNode()
        Dim GridLevelNode2 As DevExpress.XtraGrid.GridLevelNode = New DevExpress.XtraGrid.GridLevelNode()
        Me.PagosGridView = New DevExpress.XtraGrid.Views.Grid.GridView()
        Me.TipoDocumentoGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.FechaPagoPagoGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.UUIDPagoGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.SeriePagoGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.FolioPagoGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.MonedaPagoGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.TipoCambioPagoGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.ParcialidadPagoGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.ImportePagoColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.ImportePagadoGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.SaldoAntGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.SaldoActGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.CanceladoPagoGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.repositoryItemCheckEdit2 = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.UUIDDoctoRelGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.SATPagoGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.SATRepositoryItemCheckEdit = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.EmpresaPagoGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.EmpresaRepositoryItemCheckEdit = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.ImportGrid2Control1 = New DevExpress.XtraGrid.GridControl()
        Me.NotasDeCreditoGridView = New DevExpress.XtraGrid.Views.Grid.GridView()
        Me.FechaPagoNCGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.UUIDNCGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.SerieNCGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.FolioNCGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.MonedaNCGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.TipoCambioNCGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.ImporteNCColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.ImporteNCPagadoGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.CanceladoNCGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.UUIDDoctoRelNCGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.SATNCGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.NCSATRepositoryItemCheckEdit = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.EmpresaNCGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.ImportGrid1View = New DevExpress.XtraGrid.Views.Grid.GridView()
        Me.IdGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.OrigenGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.SerieGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.FolioGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.FechaEmisiongridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.FechaTimbradoGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.RFCEmisorGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.RFCReceptorGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.DescuentoGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.TotalGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.AgrupacionGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.AgrupacionRepositoryItemLookUpEdit = New DevExpress.XtraEditors.Repository.RepositoryItemLookUpEdit()
        Me.TipoComprobanteGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.RazonSocialEmisorGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.RazonSocialReceptorGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.UUIDGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.SubTotalGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.IvaGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.MonedaGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.IsCancelledGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.IsCancelledRepositoryItemCheckEdit = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.MessageGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.RepositoryItemMemoEdit1 = New DevExpress.XtraEditors.Repository.RepositoryItemMemoEdit()
        Me.IsValidGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.IsValidRepositoryItemCheckEdit = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.TipoNominaGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.PeriodicidadGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.PolizaGeneradaGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.PolizaGeneradaRepositoryItemCheckEdit = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.PorcentajeISHGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.ImporteISHGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.VersionGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.FormaDePagoGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.MetodoDePagoGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.AddendagridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.repositoryItemCheckEdit1 = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.TotalDePagosGenericosGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.TotalDePagosGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.TotalDeNotasGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.TotalPagadoGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.SaldoGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.EstatusCancelaciongridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.PagadoGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.SATGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.EmpresaGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.splashScreenManager1 = New DevExpress.XtraSplashScreen.SplashScreenManager(Me, GetType(Global.LORVAVEX.MINETRA.Satelites.Cancelaciones.WinForms.WaitForm1), True, True)
        Me.RibbonPage1 = New DevExpress.XtraBars.Ribbon.RibbonPage()
        Me.RibbonPageGroup1 = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.VerXMLBarButtonItem = New DevExpress.XtraBars.BarButtonItem()
        Me.VerPrintFormatBarButtonItem = New DevExpress.XtraBars.BarButtonItem()
        Me.RibbonPageGroup2 = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.DownloadXMLBarButtonItem = New DevExpress.XtraBars.BarButtonItem()
        Me.DownloadPDFBarButtonItem = New DevExpress.XtraBars.BarButtonItem()
        Me.RibbonPageGroup3 = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.CancelBarButtonItem = New DevExpress.XtraBars.BarButtonItem()
        Me.PendingCancellationsBarButtonItem = New DevExpress.XtraBars.BarButtonItem()
        Me.RibbonPageGroup4 = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.FilterBarButtonItem = New DevExpress.XtraBars.BarButtonItem()
        Me.SearchBarButtonItem = New DevExpress.XtraBars.BarButtonItem()
        Me.ExportExcelBarButtonItem = New DevExpress.XtraBars.BarButtonItem()
        Me.Largeimage = New DevExpress.Utils.ImageCollection(Me.components)
        Me.OrigenlabelControl = New DevExpress.XtraEditors.LabelControl()
        Me.splitContainerControl1 = New DevExpress.XtraEditors.SplitContainerControl()
        Me.MonthComboBoxEdit = New DevExpress.XtraEditors.ComboBoxEdit()
        Me.LabelControl2 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl1 = New DevExpress.XtraEditors.LabelControl()
        Me.SearchSimpleButton = New DevExpress.XtraEditors.SimpleButton()
        Me.AnioSpinEdit = New DevExpress.XtraEditors.SpinEdit()
        CType(Me.RibbonControl, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ClientPanel, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ClientPanel.SuspendLayout()
        CType(Me.GeneralSmallImageCollection, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.RepositoryItemProgressBar1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PagosGridView, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.repositoryItemCheckEdit2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SATRepositoryItemCheckEdit, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.EmpresaRepositoryItemCheckEdit, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ImportGrid2Control1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NotasDeCreditoGridView, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NCSATRepositoryItemCheckEdit, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ImportGrid1View, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.AgrupacionRepositoryItemLookUpEdit, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.IsCancelledRepositoryItemCheckEdit, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.RepositoryItemMemoEdit1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.IsValidRepositoryItemCheckEdit, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PolizaGeneradaRepositoryItemCheckEdit, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.repositoryItemCheckEdit1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Largeimage, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.splitContainerControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.splitContainerControl1.SuspendLayout()
        CType(Me.MonthComboBoxEdit.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.AnioSpinEdit.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'RibbonControl
        '
        Me.RibbonControl.ApplicationButtonImageOptions.Image = CType(resources.GetObject("RibbonControl.ApplicationButtonImageOptions.Image"), System.Drawing.Image)
        Me.RibbonControl.ExpandCollapseItem.Id = 0
        Me.RibbonControl.Items.AddRange(New DevExpress.XtraBars.BarItem() {Me.VerXMLBarButtonItem, Me.VerPrintFormatBarButtonItem, Me.DownloadXMLBarButtonItem, Me.DownloadPDFBarButtonItem, Me.CancelBarButtonItem, Me.PendingCancellationsBarButtonItem, Me.FilterBarButtonItem, Me.SearchBarButtonItem, Me.ExportExcelBarButtonItem})
        Me.RibbonControl.LargeImages = Me.Largeimage
        Me.RibbonControl.MaxItemId = 19
        Me.RibbonControl.Pages.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPage() {Me.RibbonPage1})
        Me.RibbonControl.SearchEditItem.Alignment = DevExpress.XtraBars.BarItemLinkAlignment.Left
        Me.RibbonControl.SearchEditItem.EditWidth = 150
        Me.RibbonControl.SearchEditItem.Id = -5000
        Me.RibbonControl.SearchEditItem.ImageOptions.AllowGlyphSkinning = DevExpress.Utils.DefaultBoolean.[True]
        Me.RibbonControl.Size = New System.Drawing.Size(1010, 130)
        Me.RibbonControl.Toolbar.ShowCustomizeItem = False
        '
        'ClientPanel
        '
        Me.ClientPanel.Controls.Add(Me.OrigenlabelControl)
        Me.ClientPanel.Controls.Add(Me.splitContainerControl1)
        Me.ClientPanel.Controls.Add(Me.MonthComboBoxEdit)
        Me.ClientPanel.Controls.Add(Me.LabelControl2)
        Me.ClientPanel.Controls.Add(Me.LabelControl1)
        Me.ClientPanel.Controls.Add(Me.SearchSimpleButton)
        Me.ClientPanel.Controls.Add(Me.AnioSpinEdit)
        Me.ClientPanel.Location = New System.Drawing.Point(0, 130)
        Me.ClientPanel.Size = New System.Drawing.Size(1010, 417)
        '
        'GeneralSmallImageCollection
        '
        Me.GeneralSmallImageCollection.ImageStream = CType(resources.GetObject("GeneralSmallImageCollection.ImageStream"), DevExpress.Utils.ImageCollectionStreamer)
        Me.GeneralSmallImageCollection.Images.SetKeyName(0, "exit_24_hot.png")
        Me.GeneralSmallImageCollection.Images.SetKeyName(1, "user_32.png")
        Me.GeneralSmallImageCollection.Images.SetKeyName(2, "win_32_hot.png")
        Me.GeneralSmallImageCollection.Images.SetKeyName(3, "Help.png")
        Me.GeneralSmallImageCollection.Images.SetKeyName(4, "1412975925_Revert.png")
        '
        'PagosGridView
        '
        Me.PagosGridView.ChildGridLevelName = "Pagos"
        Me.PagosGridView.Columns.AddRange(New DevExpress.XtraGrid.Columns.GridColumn() {Me.TipoDocumentoGridColumn, Me.FechaPagoPagoGridColumn, Me.UUIDPagoGridColumn, Me.SeriePagoGridColumn, Me.FolioPagoGridColumn, Me.MonedaPagoGridColumn, Me.TipoCambioPagoGridColumn, Me.ParcialidadPagoGridColumn, Me.ImportePagoColumn, Me.ImportePagadoGridColumn, Me.SaldoAntGridColumn, Me.SaldoActGridColumn, Me.CanceladoPagoGridColumn, Me.UUIDDoctoRelGridColumn, Me.SATPagoGridColumn, Me.EmpresaPagoGridColumn})
        Me.PagosGridView.GridControl = Me.ImportGrid2Control1
        Me.PagosGridView.Name = "PagosGridView"
        Me.PagosGridView.OptionsView.ShowGroupPanel = False
        '
        'TipoDocumentoGridColumn
        '
        Me.TipoDocumentoGridColumn.Caption = "Documento"
        Me.TipoDocumentoGridColumn.FieldName = "TipoDocumento"
        Me.TipoDocumentoGridColumn.Name = "TipoDocumentoGridColumn"
        '
        'FechaPagoPagoGridColumn
        '
        Me.FechaPagoPagoGridColumn.Caption = "Fecha de Pago"
        Me.FechaPagoPagoGridColumn.FieldName = "FechaPagoPago"
        Me.FechaPagoPagoGridColumn.Name = "FechaPagoPagoGridColumn"
        Me.FechaPagoPagoGridColumn.OptionsColumn.AllowEdit = False
        Me.FechaPagoPagoGridColumn.OptionsColumn.ReadOnly = True
        Me.FechaPagoPagoGridColumn.Visible = True
        Me.FechaPagoPagoGridColumn.VisibleIndex = 0
        '
        'UUIDPagoGridColumn
        '
        Me.UUIDPagoGridColumn.Caption = "UUID de Pago"
        Me.UUIDPagoGridColumn.FieldName = "UUIDPago"
        Me.UUIDPagoGridColumn.MinWidth = 50
        Me.UUIDPagoGridColumn.Name = "UUIDPagoGridColumn"
        Me.UUIDPagoGridColumn.OptionsColumn.AllowEdit = False
        Me.UUIDPagoGridColumn.OptionsColumn.ReadOnly = True
        Me.UUIDPagoGridColumn.Visible = True
        Me.UUIDPagoGridColumn.VisibleIndex = 1
        '
        'SeriePagoGridColumn
        '
        Me.SeriePagoGridColumn.Caption = "Serie"
        Me.SeriePagoGridColumn.FieldName = "SeriePago"
        Me.SeriePagoGridColumn.Name = "SeriePagoGridColumn"
        Me.SeriePagoGridColumn.OptionsColumn.AllowEdit = False
        Me.SeriePagoGridColumn.OptionsColumn.ReadOnly = True
        Me.SeriePagoGridColumn.Visible = True
        Me.SeriePagoGridColumn.VisibleIndex = 2
        '
        'FolioPagoGridColumn
        '
        Me.FolioPagoGridColumn.Caption = "Folio"
        Me.FolioPagoGridColumn.FieldName = "FolioPago"
        Me.FolioPagoGridColumn.Name = "FolioPagoGridColumn"
        Me.FolioPagoGridColumn.OptionsColumn.AllowEdit = False
        Me.FolioPagoGridColumn.OptionsColumn.ReadOnly = True
        Me.FolioPagoGridColumn.Visible = True
        Me.FolioPagoGridColumn.VisibleIndex = 3
        '
        'MonedaPagoGridColumn
        '
        Me.MonedaPagoGridColumn.Caption = "Moneda"
        Me.MonedaPagoGridColumn.FieldName = "MonedaPago"
        Me.MonedaPagoGridColumn.Name = "MonedaPagoGridColumn"
        Me.MonedaPagoGridColumn.Visible = True
        Me.MonedaPagoGridColumn.VisibleIndex = 4
        '
        'TipoCambioPagoGridColumn
        '
        Me.TipoCambioPagoGridColumn.Caption = "Tipo de Cambio"
        Me.TipoCambioPagoGridColumn.FieldName = "TipoCambioPago"
        Me.TipoCambioPagoGridColumn.Name = "TipoCambioPagoGridColumn"
        Me.TipoCambioPagoGridColumn.OptionsColumn.AllowEdit = False
        Me.TipoCambioPagoGridColumn.OptionsColumn.ReadOnly = True
        Me.TipoCambioPagoGridColumn.Visible = True
        Me.TipoCambioPagoGridColumn.VisibleIndex = 5
        '
        'ParcialidadPagoGridColumn
        '
        Me.ParcialidadPagoGridColumn.Caption = "Num. Parcialidad"
        Me.ParcialidadPagoGridColumn.FieldName = "ParcialidadPago"
        Me.ParcialidadPagoGridColumn.Name = "ParcialidadPagoGridColumn"
        Me.ParcialidadPagoGridColumn.OptionsColumn.AllowEdit = False
        Me.ParcialidadPagoGridColumn.OptionsColumn.ReadOnly = True
        Me.ParcialidadPagoGridColumn.Visible = True
        Me.ParcialidadPagoGridColumn.VisibleIndex = 6
        '
        'ImportePagoColumn
        '
        Me.ImportePagoColumn.Caption = "Total del Pago"
        Me.ImportePagoColumn.DisplayFormat.FormatString = "C"
        Me.ImportePagoColumn.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Custom
        Me.ImportePagoColumn.FieldName = "ImportePago"
        Me.ImportePagoColumn.Name = "ImportePagoColumn"
        Me.ImportePagoColumn.OptionsColumn.AllowEdit = False
        Me.ImportePagoColumn.OptionsColumn.ReadOnly = True
        Me.ImportePagoColumn.Visible = True
        Me.ImportePagoColumn.VisibleIndex = 7
        '
        'ImportePagadoGridColumn
        '
        Me.ImportePagadoGridColumn.Caption = "Importe Pagado"
        Me.ImportePagadoGridColumn.DisplayFormat.FormatString = "C"
        Me.ImportePagadoGridColumn.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Custom
        Me.ImportePagadoGridColumn.FieldName = "ImportePagado"
        Me.ImportePagadoGridColumn.Name = "ImportePagadoGridColumn"
        Me.ImportePagadoGridColumn.OptionsColumn.AllowEdit = False
        Me.ImportePagadoGridColumn.OptionsColumn.ReadOnly = True
        Me.ImportePagadoGridColumn.Visible = True
        Me.ImportePagadoGridColumn.VisibleIndex = 8
        '
        'SaldoAntGridColumn
        '
        Me.SaldoAntGridColumn.Caption = "Saldo Anterior"
        Me.SaldoAntGridColumn.DisplayFormat.FormatString = "C"
        Me.SaldoAntGridColumn.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Custom
        Me.SaldoAntGridColumn.FieldName = "SaldoAnterior"
        Me.SaldoAntGridColumn.Name = "SaldoAntGridColumn"
        Me.SaldoAntGridColumn.OptionsColumn.AllowEdit = False
        Me.SaldoAntGridColumn.OptionsColumn.ReadOnly = True
        Me.SaldoAntGridColumn.Visible = True
        Me.SaldoAntGridColumn.VisibleIndex = 9
        '
        'SaldoActGridColumn
        '
        Me.SaldoActGridColumn.Caption = "Saldo Actual"
        Me.SaldoActGridColumn.DisplayFormat.FormatString = "C"
        Me.SaldoActGridColumn.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Custom
        Me.SaldoActGridColumn.FieldName = "SaldoActual"
        Me.SaldoActGridColumn.Name = "SaldoActGridColumn"
        Me.SaldoActGridColumn.OptionsColumn.AllowEdit = False
        Me.SaldoActGridColumn.OptionsColumn.ReadOnly = True
        Me.SaldoActGridColumn.Visible = True
        Me.SaldoActGridColumn.VisibleIndex = 10
        '
        'CanceladoPagoGridColumn
        '
        Me.CanceladoPagoGridColumn.Caption = "Cancelado"
        Me.CanceladoPagoGridColumn.ColumnEdit = Me.repositoryItemCheckEdit2
        Me.CanceladoPagoGridColumn.FieldName = "CanceladoPago"
        Me.CanceladoPagoGridColumn.Name = "CanceladoPagoGridColumn"
        '
        'repositoryItemCheckEdit2
        '
        Me.repositoryItemCheckEdit2.AutoHeight = False
        Me.repositoryItemCheckEdit2.CheckStyle = DevExpress.XtraEditors.Controls.CheckStyles.Style16
        Me.repositoryItemCheckEdit2.Name = "repositoryItemCheckEdit2"
        Me.repositoryItemCheckEdit2.ReadOnly = True
        '
        'UUIDDoctoRelGridColumn
        '
        Me.UUIDDoctoRelGridColumn.Caption = "UUIDDoctoRel"
        Me.UUIDDoctoRelGridColumn.FieldName = "UUIDDoctoRel"
        Me.UUIDDoctoRelGridColumn.Name = "UUIDDoctoRelGridColumn"
        '
        'SATPagoGridColumn
        '
        Me.SATPagoGridColumn.Caption = "SAT"
        Me.SATPagoGridColumn.ColumnEdit = Me.SATRepositoryItemCheckEdit
        Me.SATPagoGridColumn.FieldName = "SAT"
        Me.SATPagoGridColumn.Name = "SATPagoGridColumn"
        Me.SATPagoGridColumn.Visible = True
        Me.SATPagoGridColumn.VisibleIndex = 11
        '
        'SATRepositoryItemCheckEdit
        '
        Me.SATRepositoryItemCheckEdit.AutoHeight = False
        Me.SATRepositoryItemCheckEdit.CheckBoxOptions.Style = DevExpress.XtraEditors.Controls.CheckBoxStyle.SvgToggle1
        Me.SATRepositoryItemCheckEdit.ImageOptions.ImageChecked = CType(resources.GetObject("SATRepositoryItemCheckEdit.ImageOptions.ImageChecked"), System.Drawing.Image)
        Me.SATRepositoryItemCheckEdit.ImageOptions.ImageUnchecked = CType(resources.GetObject("SATRepositoryItemCheckEdit.ImageOptions.ImageUnchecked"), System.Drawing.Image)
        Me.SATRepositoryItemCheckEdit.Name = "SATRepositoryItemCheckEdit"
        '
        'EmpresaPagoGridColumn
        '
        Me.EmpresaPagoGridColumn.Caption = "Empresa"
        Me.EmpresaPagoGridColumn.ColumnEdit = Me.EmpresaRepositoryItemCheckEdit
        Me.EmpresaPagoGridColumn.FieldName = "Empresa"
        Me.EmpresaPagoGridColumn.Name = "EmpresaPagoGridColumn"
        Me.EmpresaPagoGridColumn.Visible = True
        Me.EmpresaPagoGridColumn.VisibleIndex = 12
        '
        'EmpresaRepositoryItemCheckEdit
        '
        Me.EmpresaRepositoryItemCheckEdit.AutoHeight = False
        Me.EmpresaRepositoryItemCheckEdit.CheckBoxOptions.Style = DevExpress.XtraEditors.Controls.CheckBoxStyle.SvgToggle1
        Me.EmpresaRepositoryItemCheckEdit.ImageOptions.ImageChecked = CType(resources.GetObject("EmpresaRepositoryItemCheckEdit.ImageOptions.ImageChecked"), System.Drawing.Image)
        Me.EmpresaRepositoryItemCheckEdit.ImageOptions.ImageUnchecked = CType(resources.GetObject("EmpresaRepositoryItemCheckEdit.ImageOptions.ImageUnchecked"), System.Drawing.Image)
        Me.EmpresaRepositoryItemCheckEdit.Name = "EmpresaRepositoryItemCheckEdit"
        '
        'ImportGrid2Control1
        '
        Me.ImportGrid2Control1.Dock = System.Windows.Forms.DockStyle.Fill
        GridLevelNode1.LevelTemplate = Me.PagosGridView
        GridLevelNode1.RelationName = "Pagos"
        GridLevelNode2.LevelTemplate = Me.NotasDeCreditoGridView
        GridLevelNode2.RelationName = "Notas de Crédito"
        Me.ImportGrid2Control1.LevelTree.Nodes.AddRange(New DevExpress.XtraGrid.GridLevelNode() {GridLevelNode1, GridLevelNode2})
        Me.ImportGrid2Control1.Location = New System.Drawing.Point(0, 0)
        Me.ImportGrid2Control1.MainView = Me.ImportGrid1View
        Me.ImportGrid2Control1.Name = "ImportGrid2Control1"
        Me.ImportGrid2Control1.RepositoryItems.AddRange(New DevExpress.XtraEditors.Repository.RepositoryItem() {Me.AgrupacionRepositoryItemLookUpEdit, Me.RepositoryItemMemoEdit1, Me.IsValidRepositoryItemCheckEdit, Me.PolizaGeneradaRepositoryItemCheckEdit, Me.repositoryItemCheckEdit1, Me.repositoryItemCheckEdit2, Me.IsCancelledRepositoryItemCheckEdit, Me.SATRepositoryItemCheckEdit, Me.EmpresaRepositoryItemCheckEdit, Me.NCSATRepositoryItemCheckEdit})
        Me.ImportGrid2Control1.Size = New System.Drawing.Size(1007, 378)
        Me.ImportGrid2Control1.TabIndex = 16
        Me.ImportGrid2Control1.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {Me.NotasDeCreditoGridView, Me.ImportGrid1View, Me.PagosGridView})
        '
        'NotasDeCreditoGridView
        '
        Me.NotasDeCreditoGridView.ChildGridLevelName = "Documentos Relacionados"
        Me.NotasDeCreditoGridView.Columns.AddRange(New DevExpress.XtraGrid.Columns.GridColumn() {Me.FechaPagoNCGridColumn, Me.UUIDNCGridColumn, Me.SerieNCGridColumn, Me.FolioNCGridColumn, Me.MonedaNCGridColumn, Me.TipoCambioNCGridColumn, Me.ImporteNCColumn, Me.ImporteNCPagadoGridColumn, Me.CanceladoNCGridColumn, Me.UUIDDoctoRelNCGridColumn, Me.SATNCGridColumn, Me.EmpresaNCGridColumn})
        Me.NotasDeCreditoGridView.GridControl = Me.ImportGrid2Control1
        Me.NotasDeCreditoGridView.Name = "NotasDeCreditoGridView"
        Me.NotasDeCreditoGridView.OptionsView.ShowGroupPanel = False
        '
        'FechaPagoNCGridColumn
        '
        Me.FechaPagoNCGridColumn.Caption = "Fecha de Pago"
        Me.FechaPagoNCGridColumn.FieldName = "FechaPagoNC"
        Me.FechaPagoNCGridColumn.Name = "FechaPagoNCGridColumn"
        Me.FechaPagoNCGridColumn.OptionsColumn.AllowEdit = False
        Me.FechaPagoNCGridColumn.OptionsColumn.ReadOnly = True
        Me.FechaPagoNCGridColumn.Visible = True
        Me.FechaPagoNCGridColumn.VisibleIndex = 0
        '
        'UUIDNCGridColumn
        '
        Me.UUIDNCGridColumn.Caption = "UUID de Nota de Crédito"
        Me.UUIDNCGridColumn.FieldName = "UUIDNC"
        Me.UUIDNCGridColumn.Name = "UUIDNCGridColumn"
        Me.UUIDNCGridColumn.OptionsColumn.AllowEdit = False
        Me.UUIDNCGridColumn.OptionsColumn.ReadOnly = True
        Me.UUIDNCGridColumn.Visible = True
        Me.UUIDNCGridColumn.VisibleIndex = 1
        '
        'SerieNCGridColumn
        '
        Me.SerieNCGridColumn.Caption = "Serie"
        Me.SerieNCGridColumn.FieldName = "SerieNC"
        Me.SerieNCGridColumn.Name = "SerieNCGridColumn"
        Me.SerieNCGridColumn.OptionsColumn.AllowEdit = False
        Me.SerieNCGridColumn.OptionsColumn.ReadOnly = True
        Me.SerieNCGridColumn.Visible = True
        Me.SerieNCGridColumn.VisibleIndex = 2
        '
        'FolioNCGridColumn
        '
        Me.FolioNCGridColumn.Caption = "Folio"
        Me.FolioNCGridColumn.FieldName = "FolioNC"
        Me.FolioNCGridColumn.Name = "FolioNCGridColumn"
        Me.FolioNCGridColumn.OptionsColumn.AllowEdit = False
        Me.FolioNCGridColumn.OptionsColumn.ReadOnly = True
        Me.FolioNCGridColumn.Visible = True
        Me.FolioNCGridColumn.VisibleIndex = 3
        '
        'MonedaNCGridColumn
        '
        Me.MonedaNCGridColumn.Caption = "Moneda"
        Me.MonedaNCGridColumn.FieldName = "MonedaNC"
        Me.MonedaNCGridColumn.Name = "MonedaNCGridColumn"
        Me.MonedaNCGridColumn.OptionsColumn.AllowEdit = False
        Me.MonedaNCGridColumn.OptionsColumn.ReadOnly = True
        Me.MonedaNCGridColumn.Visible = True
        Me.MonedaNCGridColumn.VisibleIndex = 4
        '
        'TipoCambioNCGridColumn
        '
        Me.TipoCambioNCGridColumn.Caption = "Tipo de Cambio"
        Me.TipoCambioNCGridColumn.FieldName = "TipoCambioNC"
        Me.TipoCambioNCGridColumn.Name = "TipoCambioNCGridColumn"
        Me.TipoCambioNCGridColumn.OptionsColumn.AllowEdit = False
        Me.TipoCambioNCGridColumn.OptionsColumn.ReadOnly = True
        Me.TipoCambioNCGridColumn.Visible = True
        Me.TipoCambioNCGridColumn.VisibleIndex = 5
        '
        'ImporteNCColumn
        '
        Me.ImporteNCColumn.Caption = "Total del Pago"
        Me.ImporteNCColumn.DisplayFormat.FormatString = "C"
        Me.ImporteNCColumn.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Custom
        Me.ImporteNCColumn.FieldName = "ImporteNC"
        Me.ImporteNCColumn.Name = "ImporteNCColumn"
        Me.ImporteNCColumn.OptionsColumn.AllowEdit = False
        Me.ImporteNCColumn.OptionsColumn.ReadOnly = True
        Me.ImporteNCColumn.Visible = True
        Me.ImporteNCColumn.VisibleIndex = 6
        '
        'ImporteNCPagadoGridColumn
        '
        Me.ImporteNCPagadoGridColumn.Caption = "Importe Pagado"
        Me.ImporteNCPagadoGridColumn.DisplayFormat.FormatString = "C"
        Me.ImporteNCPagadoGridColumn.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Custom
        Me.ImporteNCPagadoGridColumn.FieldName = "ImporteNCPagado"
        Me.ImporteNCPagadoGridColumn.Name = "ImporteNCPagadoGridColumn"
        Me.ImporteNCPagadoGridColumn.OptionsColumn.AllowEdit = False
        Me.ImporteNCPagadoGridColumn.OptionsColumn.ReadOnly = True
        Me.ImporteNCPagadoGridColumn.Visible = True
        Me.ImporteNCPagadoGridColumn.VisibleIndex = 7
        '
        'CanceladoNCGridColumn
        '
        Me.CanceladoNCGridColumn.Caption = "Cancelado"
        Me.CanceladoNCGridColumn.FieldName = "CanceladoNC"
        Me.CanceladoNCGridColumn.Name = "CanceladoNCGridColumn"
        Me.CanceladoNCGridColumn.OptionsColumn.AllowEdit = False
        Me.CanceladoNCGridColumn.OptionsColumn.ReadOnly = True
        '
        'UUIDDoctoRelNCGridColumn
        '
        Me.UUIDDoctoRelNCGridColumn.Caption = "UUIDDoctoRelNC"
        Me.UUIDDoctoRelNCGridColumn.FieldName = "UUIDDoctoRelNC"
        Me.UUIDDoctoRelNCGridColumn.Name = "UUIDDoctoRelNCGridColumn"
        Me.UUIDDoctoRelNCGridColumn.OptionsColumn.AllowEdit = False
        Me.UUIDDoctoRelNCGridColumn.OptionsColumn.ReadOnly = True
        '
        'SATNCGridColumn
        '
        Me.SATNCGridColumn.Caption = "SAT"
        Me.SATNCGridColumn.ColumnEdit = Me.NCSATRepositoryItemCheckEdit
        Me.SATNCGridColumn.FieldName = "SAT"
        Me.SATNCGridColumn.Name = "SATNCGridColumn"
        Me.SATNCGridColumn.Visible = True
        Me.SATNCGridColumn.VisibleIndex = 8
        '
        'NCSATRepositoryItemCheckEdit
        '
        Me.NCSATRepositoryItemCheckEdit.AutoHeight = False
        Me.NCSATRepositoryItemCheckEdit.CheckBoxOptions.Style = DevExpress.XtraEditors.Controls.CheckBoxStyle.SvgToggle1
        Me.NCSATRepositoryItemCheckEdit.ImageOptions.ImageChecked = CType(resources.GetObject("NCSATRepositoryItemCheckEdit.ImageOptions.ImageChecked"), System.Drawing.Image)
        Me.NCSATRepositoryItemCheckEdit.ImageOptions.ImageUnchecked = CType(resources.GetObject("NCSATRepositoryItemCheckEdit.ImageOptions.ImageUnchecked"), System.Drawing.Image)
        Me.NCSATRepositoryItemCheckEdit.Name = "NCSATRepositoryItemCheckEdit"
        '
        'EmpresaNCGridColumn
        '
        Me.EmpresaNCGridColumn.Caption = "Empresa"
        Me.EmpresaNCGridColumn.ColumnEdit = Me.EmpresaRepositoryItemCheckEdit
        Me.EmpresaNCGridColumn.FieldName = "Empresa"
        Me.EmpresaNCGridColumn.Name = "EmpresaNCGridColumn"
        Me.EmpresaNCGridColumn.Visible = True
        Me.EmpresaNCGridColumn.VisibleIndex = 9
        '
        'ImportGrid1View
        '
        Me.ImportGrid1View.Columns.AddRange(New DevExpress.XtraGrid.Columns.GridColumn() {Me.IdGridColumn, Me.OrigenGridColumn, Me.SerieGridColumn, Me.FolioGridColumn, Me.FechaEmisiongridColumn, Me.FechaTimbradoGridColumn, Me.RFCEmisorGridColumn, Me.RFCReceptorGridColumn, Me.DescuentoGridColumn, Me.TotalGridColumn, Me.AgrupacionGridColumn, Me.TipoComprobanteGridColumn, Me.RazonSocialEmisorGridColumn, Me.RazonSocialReceptorGridColumn, Me.UUIDGridColumn, Me.SubTotalGridColumn, Me.IvaGridColumn, Me.MonedaGridColumn, Me.IsCancelledGridColumn, Me.MessageGridColumn, Me.IsValidGridColumn, Me.TipoNominaGridColumn, Me.PeriodicidadGridColumn, Me.PolizaGeneradaGridColumn, Me.PorcentajeISHGridColumn, Me.ImporteISHGridColumn, Me.VersionGridColumn, Me.FormaDePagoGridColumn, Me.MetodoDePagoGridColumn, Me.AddendagridColumn, Me.TotalDePagosGenericosGridColumn, Me.TotalDePagosGridColumn, Me.TotalDeNotasGridColumn, Me.TotalPagadoGridColumn, Me.SaldoGridColumn, Me.EstatusCancelaciongridColumn, Me.PagadoGridColumn, Me.SATGridColumn, Me.EmpresaGridColumn})
        Me.ImportGrid1View.CustomizationFormBounds = New System.Drawing.Rectangle(816, 516, 208, 168)
        Me.ImportGrid1View.GridControl = Me.ImportGrid2Control1
        Me.ImportGrid1View.GroupSummary.AddRange(New DevExpress.XtraGrid.GridSummaryItem() {New DevExpress.XtraGrid.GridGroupSummaryItem(DevExpress.Data.SummaryItemType.Sum, "Total", Me.TotalGridColumn, "{0:C}"), New DevExpress.XtraGrid.GridGroupSummaryItem(DevExpress.Data.SummaryItemType.Count, "Id", Me.IdGridColumn, "{0} Registros"), New DevExpress.XtraGrid.GridGroupSummaryItem(DevExpress.Data.SummaryItemType.Sum, "Subtotal", Me.SubTotalGridColumn, "{0:C}"), New DevExpress.XtraGrid.GridGroupSummaryItem(DevExpress.Data.SummaryItemType.Sum, "Iva", Me.IvaGridColumn, "{0:C}"), New DevExpress.XtraGrid.GridGroupSummaryItem(DevExpress.Data.SummaryItemType.[Sum], "TotalDePagosGenericos", Me.TotalDePagosGenericosGridColumn, "{0:C2}"), New DevExpress.XtraGrid.GridGroupSummaryItem(DevExpress.Data.SummaryItemType.[Sum], "TotalDePagos", Me.TotalDePagosGridColumn, "{0:C2}"), New DevExpress.XtraGrid.GridGroupSummaryItem(DevExpress.Data.SummaryItemType.[Sum], "TotalDeNotas", Me.TotalDeNotasGridColumn, "{0:C2}")})
        Me.ImportGrid1View.Name = "ImportGrid1View"
        Me.ImportGrid1View.OptionsBehavior.Editable = False
        Me.ImportGrid1View.OptionsBehavior.ReadOnly = True
        Me.ImportGrid1View.OptionsSelection.MultiSelect = True
        Me.ImportGrid1View.OptionsSelection.MultiSelectMode = DevExpress.XtraGrid.Views.Grid.GridMultiSelectMode.CheckBoxRowSelect
        Me.ImportGrid1View.OptionsView.ColumnAutoWidth = False
        Me.ImportGrid1View.OptionsView.ShowFooter = True
        '
        'IdGridColumn
        '
        Me.IdGridColumn.Caption = "Id"
        Me.IdGridColumn.FieldName = "ID"
        Me.IdGridColumn.Name = "IdGridColumn"
        Me.IdGridColumn.OptionsColumn.ReadOnly = True
        Me.IdGridColumn.Summary.AddRange(New DevExpress.XtraGrid.GridSummaryItem() {New DevExpress.XtraGrid.GridColumnSummaryItem(DevExpress.Data.SummaryItemType.Count, "ID", "{0} Registros")})
        Me.IdGridColumn.Visible = True
        Me.IdGridColumn.VisibleIndex = 1
        Me.IdGridColumn.Width = 104
        '
        'OrigenGridColumn
        '
        Me.OrigenGridColumn.Caption = "Origen"
        Me.OrigenGridColumn.FieldName = "Origen"
        Me.OrigenGridColumn.Name = "OrigenGridColumn"
        Me.OrigenGridColumn.OptionsColumn.ReadOnly = True
        Me.OrigenGridColumn.OptionsFilter.AutoFilterCondition = DevExpress.XtraGrid.Columns.AutoFilterCondition.[Like]
        Me.OrigenGridColumn.Visible = True
        Me.OrigenGridColumn.VisibleIndex = 5
        '
        'SerieGridColumn
        '
        Me.SerieGridColumn.Caption = "Serie"
        Me.SerieGridColumn.FieldName = "Serie"
        Me.SerieGridColumn.Name = "SerieGridColumn"
        Me.SerieGridColumn.OptionsColumn.ReadOnly = True
        Me.SerieGridColumn.OptionsFilter.AutoFilterCondition = DevExpress.XtraGrid.Columns.AutoFilterCondition.[Like]
        Me.SerieGridColumn.Visible = True
        Me.SerieGridColumn.VisibleIndex = 2
        Me.SerieGridColumn.Width = 31
        '
        'FolioGridColumn
        '
        Me.FolioGridColumn.Caption = "Folio"
        Me.FolioGridColumn.FieldName = "Folio"
        Me.FolioGridColumn.Name = "FolioGridColumn"
        Me.FolioGridColumn.OptionsColumn.ReadOnly = True
        Me.FolioGridColumn.Visible = True
        Me.FolioGridColumn.VisibleIndex = 3
        Me.FolioGridColumn.Width = 28
        '
        'FechaEmisiongridColumn
        '
        Me.FechaEmisiongridColumn.Caption = "Fecha Emisión"
        Me.FechaEmisiongridColumn.DisplayFormat.FormatString = "G"
        Me.FechaEmisiongridColumn.DisplayFormat.FormatType = DevExpress.Utils.FormatType.DateTime
        Me.FechaEmisiongridColumn.FieldName = "FechaFacturacion"
        Me.FechaEmisiongridColumn.Name = "FechaEmisiongridColumn"
        Me.FechaEmisiongridColumn.OptionsColumn.ReadOnly = True
        Me.FechaEmisiongridColumn.Visible = True
        Me.FechaEmisiongridColumn.VisibleIndex = 4
        Me.FechaEmisiongridColumn.Width = 29
        '
        'FechaTimbradoGridColumn
        '
        Me.FechaTimbradoGridColumn.Caption = "Fecha Timbrado"
        Me.FechaTimbradoGridColumn.DisplayFormat.FormatString = "G"
        Me.FechaTimbradoGridColumn.DisplayFormat.FormatType = DevExpress.Utils.FormatType.DateTime
        Me.FechaTimbradoGridColumn.FieldName = "FechaTimbrado"
        Me.FechaTimbradoGridColumn.Name = "FechaTimbradoGridColumn"
        Me.FechaTimbradoGridColumn.OptionsColumn.ReadOnly = True
        Me.FechaTimbradoGridColumn.Visible = True
        Me.FechaTimbradoGridColumn.VisibleIndex = 7
        Me.FechaTimbradoGridColumn.Width = 28
        '
        'RFCEmisorGridColumn
        '
        Me.RFCEmisorGridColumn.Caption = "RFC Emisor"
        Me.RFCEmisorGridColumn.FieldName = "RFCEmisor"
        Me.RFCEmisorGridColumn.Name = "RFCEmisorGridColumn"
        Me.RFCEmisorGridColumn.OptionsColumn.ReadOnly = True
        Me.RFCEmisorGridColumn.OptionsFilter.AutoFilterCondition = DevExpress.XtraGrid.Columns.AutoFilterCondition.[Like]
        Me.RFCEmisorGridColumn.Visible = True
        Me.RFCEmisorGridColumn.VisibleIndex = 9
        Me.RFCEmisorGridColumn.Width = 28
        '
        'RFCReceptorGridColumn
        '
        Me.RFCReceptorGridColumn.Caption = "RFC Receptor"
        Me.RFCReceptorGridColumn.FieldName = "RFCReceptor"
        Me.RFCReceptorGridColumn.Name = "RFCReceptorGridColumn"
        Me.RFCReceptorGridColumn.OptionsColumn.ReadOnly = True
        Me.RFCReceptorGridColumn.OptionsFilter.AutoFilterCondition = DevExpress.XtraGrid.Columns.AutoFilterCondition.[Like]
        Me.RFCReceptorGridColumn.Visible = True
        Me.RFCReceptorGridColumn.VisibleIndex = 12
        Me.RFCReceptorGridColumn.Width = 28
        '
        'DescuentoGridColumn
        '
        Me.DescuentoGridColumn.Caption = "Descuento"
        Me.DescuentoGridColumn.DisplayFormat.FormatString = "C"
        Me.DescuentoGridColumn.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Custom
        Me.DescuentoGridColumn.FieldName = "Descuento"
        Me.DescuentoGridColumn.Name = "DescuentoGridColumn"
        Me.DescuentoGridColumn.OptionsColumn.ReadOnly = True
        Me.DescuentoGridColumn.Summary.AddRange(New DevExpress.XtraGrid.GridSummaryItem() {New DevExpress.XtraGrid.GridColumnSummaryItem(DevExpress.Data.SummaryItemType.Sum, "Descuento", "{0:C}")})
        Me.DescuentoGridColumn.Visible = True
        Me.DescuentoGridColumn.VisibleIndex = 15
        Me.DescuentoGridColumn.Width = 29
        '
        'TotalGridColumn
        '
        Me.TotalGridColumn.Caption = "Total Factura"
        Me.TotalGridColumn.DisplayFormat.FormatString = "C"
        Me.TotalGridColumn.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Custom
        Me.TotalGridColumn.FieldName = "Total"
        Me.TotalGridColumn.Name = "TotalGridColumn"
        Me.TotalGridColumn.OptionsColumn.ReadOnly = True
        Me.TotalGridColumn.Summary.AddRange(New DevExpress.XtraGrid.GridSummaryItem() {New DevExpress.XtraGrid.GridColumnSummaryItem(DevExpress.Data.SummaryItemType.Sum, "Total", "{0:C}")})
        Me.TotalGridColumn.Visible = True
        Me.TotalGridColumn.VisibleIndex = 16
        Me.TotalGridColumn.Width = 29
        '
        'AgrupacionGridColumn
        '
        Me.AgrupacionGridColumn.Caption = "Agrupación"
        Me.AgrupacionGridColumn.ColumnEdit = Me.AgrupacionRepositoryItemLookUpEdit
        Me.AgrupacionGridColumn.FieldName = "AgrupacionId"
        Me.AgrupacionGridColumn.Name = "AgrupacionGridColumn"
        Me.AgrupacionGridColumn.OptionsColumn.AllowEdit = False
        Me.AgrupacionGridColumn.OptionsFilter.AutoFilterCondition = DevExpress.XtraGrid.Columns.AutoFilterCondition.[Like]
        '
        'AgrupacionRepositoryItemLookUpEdit
        '
        Me.AgrupacionRepositoryItemLookUpEdit.AutoHeight = False
        Me.AgrupacionRepositoryItemLookUpEdit.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.AgrupacionRepositoryItemLookUpEdit.Columns.AddRange(New DevExpress.XtraEditors.Controls.LookUpColumnInfo() {New DevExpress.XtraEditors.Controls.LookUpColumnInfo("Nombre", "Nombre")})
        Me.AgrupacionRepositoryItemLookUpEdit.Name = "AgrupacionRepositoryItemLookUpEdit"
        Me.AgrupacionRepositoryItemLookUpEdit.NullText = " "
        Me.AgrupacionRepositoryItemLookUpEdit.ReadOnly = True
        '
        'TipoComprobanteGridColumn
        '
        Me.TipoComprobanteGridColumn.Caption = "Tipo comprobante"
        Me.TipoComprobanteGridColumn.FieldName = "TipoComprobante"
        Me.TipoComprobanteGridColumn.Name = "TipoComprobanteGridColumn"
        Me.TipoComprobanteGridColumn.OptionsColumn.ReadOnly = True
        Me.TipoComprobanteGridColumn.OptionsFilter.AutoFilterCondition = DevExpress.XtraGrid.Columns.AutoFilterCondition.[Like]
        Me.TipoComprobanteGridColumn.Visible = True
        Me.TipoComprobanteGridColumn.VisibleIndex = 6
        '
        'RazonSocialEmisorGridColumn
        '
        Me.RazonSocialEmisorGridColumn.Caption = "Razon Social Emisor"
        Me.RazonSocialEmisorGridColumn.FieldName = "RazonSocialEmisor"
        Me.RazonSocialEmisorGridColumn.Name = "RazonSocialEmisorGridColumn"
        Me.RazonSocialEmisorGridColumn.Visible = True
        Me.RazonSocialEmisorGridColumn.VisibleIndex = 11
        Me.RazonSocialEmisorGridColumn.Width = 27
        '
        'RazonSocialReceptorGridColumn
        '
        Me.RazonSocialReceptorGridColumn.Caption = "Razon Social Receptor"
        Me.RazonSocialReceptorGridColumn.FieldName = "RazonSocialReceptor"
        Me.RazonSocialReceptorGridColumn.Name = "RazonSocialReceptorGridColumn"
        Me.RazonSocialReceptorGridColumn.OptionsColumn.AllowEdit = False
        Me.RazonSocialReceptorGridColumn.OptionsFilter.AutoFilterCondition = DevExpress.XtraGrid.Columns.AutoFilterCondition.[Like]
        Me.RazonSocialReceptorGridColumn.Visible = True
        Me.RazonSocialReceptorGridColumn.VisibleIndex = 13
        Me.RazonSocialReceptorGridColumn.Width = 28
        '
        'UUIDGridColumn
        '
        Me.UUIDGridColumn.Caption = "UUID"
        Me.UUIDGridColumn.FieldName = "uuid"
        Me.UUIDGridColumn.Name = "UUIDGridColumn"
        Me.UUIDGridColumn.OptionsFilter.AutoFilterCondition = DevExpress.XtraGrid.Columns.AutoFilterCondition.[Like]
        Me.UUIDGridColumn.Visible = True
        Me.UUIDGridColumn.VisibleIndex = 14
        Me.UUIDGridColumn.Width = 28
        '
        'SubTotalGridColumn
        '
        Me.SubTotalGridColumn.Caption = "Subtotal"
        Me.SubTotalGridColumn.DisplayFormat.FormatString = "C"
        Me.SubTotalGridColumn.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Custom
        Me.SubTotalGridColumn.FieldName = "Subtotal"
        Me.SubTotalGridColumn.Name = "SubTotalGridColumn"
        Me.SubTotalGridColumn.Summary.AddRange(New DevExpress.XtraGrid.GridSummaryItem() {New DevExpress.XtraGrid.GridColumnSummaryItem(DevExpress.Data.SummaryItemType.Sum, "Subtotal", "{0:C}")})
        '
        'IvaGridColumn
        '
        Me.IvaGridColumn.Caption = "IVA"
        Me.IvaGridColumn.DisplayFormat.FormatString = "C"
        Me.IvaGridColumn.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Custom
        Me.IvaGridColumn.FieldName = "Iva"
        Me.IvaGridColumn.Name = "IvaGridColumn"
        Me.IvaGridColumn.Summary.AddRange(New DevExpress.XtraGrid.GridSummaryItem() {New DevExpress.XtraGrid.GridColumnSummaryItem(DevExpress.Data.SummaryItemType.Sum, "Iva", "{0:C}")})
        '
        'MonedaGridColumn
        '
        Me.MonedaGridColumn.Caption = "Moneda"
        Me.MonedaGridColumn.FieldName = "Moneda"
        Me.MonedaGridColumn.Name = "MonedaGridColumn"
        Me.MonedaGridColumn.OptionsColumn.AllowEdit = False
        Me.MonedaGridColumn.OptionsColumn.ReadOnly = True
        Me.MonedaGridColumn.OptionsFilter.AutoFilterCondition = DevExpress.XtraGrid.Columns.AutoFilterCondition.[Like]
        Me.MonedaGridColumn.Visible = True
        Me.MonedaGridColumn.VisibleIndex = 10
        Me.MonedaGridColumn.Width = 29
        '
        'IsCancelledGridColumn
        '
        Me.IsCancelledGridColumn.Caption = "Cancelada"
        Me.IsCancelledGridColumn.ColumnEdit = Me.IsCancelledRepositoryItemCheckEdit
        Me.IsCancelledGridColumn.FieldName = "Cancelado"
        Me.IsCancelledGridColumn.Name = "IsCancelledGridColumn"
        Me.IsCancelledGridColumn.UnboundType = DevExpress.Data.UnboundColumnType.[Boolean]
        Me.IsCancelledGridColumn.Visible = True
        Me.IsCancelledGridColumn.VisibleIndex = 20
        '
        'IsCancelledRepositoryItemCheckEdit
        '
        Me.IsCancelledRepositoryItemCheckEdit.AutoHeight = False
        Me.IsCancelledRepositoryItemCheckEdit.CheckBoxOptions.Style = DevExpress.XtraEditors.Controls.CheckBoxStyle.SvgToggle1
        Me.IsCancelledRepositoryItemCheckEdit.ImageOptions.ImageChecked = Global.LORVAVEX.MINETRA.Satelites.Cancelaciones.WinForms.Forms.My.Resources.Resources.Symbol_Check
        Me.IsCancelledRepositoryItemCheckEdit.Name = "IsCancelledRepositoryItemCheckEdit"
        '
        'MessageGridColumn
        '
        Me.MessageGridColumn.Caption = "Información"
        Me.MessageGridColumn.ColumnEdit = Me.RepositoryItemMemoEdit1
        Me.MessageGridColumn.FieldName = "Informacion"
        Me.MessageGridColumn.Name = "MessageGridColumn"
        Me.MessageGridColumn.OptionsColumn.AllowEdit = False
        Me.MessageGridColumn.OptionsColumn.ReadOnly = True
        '
        'RepositoryItemMemoEdit1
        '
        Me.RepositoryItemMemoEdit1.Name = "RepositoryItemMemoEdit1"
        '
        'IsValidGridColumn
        '
        Me.IsValidGridColumn.Caption = "Es Valida"
        Me.IsValidGridColumn.ColumnEdit = Me.IsValidRepositoryItemCheckEdit
        Me.IsValidGridColumn.FieldName = "IsValid"
        Me.IsValidGridColumn.Name = "IsValidGridColumn"
        Me.IsValidGridColumn.OptionsColumn.AllowEdit = False
        Me.IsValidGridColumn.OptionsColumn.ReadOnly = True
        '
        'IsValidRepositoryItemCheckEdit
        '
        Me.IsValidRepositoryItemCheckEdit.AutoHeight = False
        Me.IsValidRepositoryItemCheckEdit.CheckStyle = DevExpress.XtraEditors.Controls.CheckStyles.Style16
        Me.IsValidRepositoryItemCheckEdit.Name = "IsValidRepositoryItemCheckEdit"
        '
        'TipoNominaGridColumn
        '
        Me.TipoNominaGridColumn.Caption = "Tipo Nomina"
        Me.TipoNominaGridColumn.FieldName = "TipoNomina"
        Me.TipoNominaGridColumn.Name = "TipoNominaGridColumn"
        '
        'PeriodicidadGridColumn
        '
        Me.PeriodicidadGridColumn.Caption = "Periodicidad"
        Me.PeriodicidadGridColumn.FieldName = "PeriodicidadPago"
        Me.PeriodicidadGridColumn.Name = "PeriodicidadGridColumn"
        '
        'PolizaGeneradaGridColumn
        '
        Me.PolizaGeneradaGridColumn.Caption = "¿Poliza Generada?"
        Me.PolizaGeneradaGridColumn.ColumnEdit = Me.PolizaGeneradaRepositoryItemCheckEdit
        Me.PolizaGeneradaGridColumn.FieldName = "PolizaGenerada"
        Me.PolizaGeneradaGridColumn.Name = "PolizaGeneradaGridColumn"
        Me.PolizaGeneradaGridColumn.OptionsColumn.AllowEdit = False
        Me.PolizaGeneradaGridColumn.OptionsColumn.AllowFocus = False
        Me.PolizaGeneradaGridColumn.OptionsColumn.ReadOnly = True
        '
        'PolizaGeneradaRepositoryItemCheckEdit
        '
        Me.PolizaGeneradaRepositoryItemCheckEdit.AutoHeight = False
        Me.PolizaGeneradaRepositoryItemCheckEdit.CheckStyle = DevExpress.XtraEditors.Controls.CheckStyles.Style16
        Me.PolizaGeneradaRepositoryItemCheckEdit.Name = "PolizaGeneradaRepositoryItemCheckEdit"
        '
        'PorcentajeISHGridColumn
        '
        Me.PorcentajeISHGridColumn.Caption = "Porcentaje ISH"
        Me.PorcentajeISHGridColumn.FieldName = "ISHPorcentaje"
        Me.PorcentajeISHGridColumn.Name = "PorcentajeISHGridColumn"
        Me.PorcentajeISHGridColumn.OptionsColumn.ReadOnly = True
        '
        'ImporteISHGridColumn
        '
        Me.ImporteISHGridColumn.Caption = "Importe ISH"
        Me.ImporteISHGridColumn.DisplayFormat.FormatString = "C"
        Me.ImporteISHGridColumn.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Custom
        Me.ImporteISHGridColumn.FieldName = "ISHImporte"
        Me.ImporteISHGridColumn.Name = "ImporteISHGridColumn"
        Me.ImporteISHGridColumn.OptionsColumn.ReadOnly = True
        Me.ImporteISHGridColumn.Summary.AddRange(New DevExpress.XtraGrid.GridSummaryItem() {New DevExpress.XtraGrid.GridColumnSummaryItem(DevExpress.Data.SummaryItemType.Sum, "ISHImporte", "{0:C}")})
        '
        'VersionGridColumn
        '
        Me.VersionGridColumn.Caption = "Versión"
        Me.VersionGridColumn.FieldName = "Version"
        Me.VersionGridColumn.Name = "VersionGridColumn"
        Me.VersionGridColumn.OptionsColumn.ReadOnly = True
        Me.VersionGridColumn.OptionsFilter.AutoFilterCondition = DevExpress.XtraGrid.Columns.AutoFilterCondition.[Like]
        Me.VersionGridColumn.Visible = True
        Me.VersionGridColumn.VisibleIndex = 17
        Me.VersionGridColumn.Width = 29
        '
        'FormaDePagoGridColumn
        '
        Me.FormaDePagoGridColumn.Caption = "Forma de Pago"
        Me.FormaDePagoGridColumn.FieldName = "FormaDePago"
        Me.FormaDePagoGridColumn.Name = "FormaDePagoGridColumn"
        Me.FormaDePagoGridColumn.OptionsColumn.ReadOnly = True
        Me.FormaDePagoGridColumn.OptionsFilter.AutoFilterCondition = DevExpress.XtraGrid.Columns.AutoFilterCondition.[Like]
        Me.FormaDePagoGridColumn.Visible = True
        Me.FormaDePagoGridColumn.VisibleIndex = 18
        Me.FormaDePagoGridColumn.Width = 40
        '
        'MetodoDePagoGridColumn
        '
        Me.MetodoDePagoGridColumn.Caption = "Método De Pago"
        Me.MetodoDePagoGridColumn.FieldName = "MetodoDePago"
        Me.MetodoDePagoGridColumn.Name = "MetodoDePagoGridColumn"
        Me.MetodoDePagoGridColumn.OptionsColumn.ReadOnly = True
        Me.MetodoDePagoGridColumn.OptionsFilter.AutoFilterCondition = DevExpress.XtraGrid.Columns.AutoFilterCondition.[Like]
        Me.MetodoDePagoGridColumn.Visible = True
        Me.MetodoDePagoGridColumn.VisibleIndex = 8
        Me.MetodoDePagoGridColumn.Width = 40
        '
        'AddendagridColumn
        '
        Me.AddendagridColumn.Caption = "Addenda"
        Me.AddendagridColumn.ColumnEdit = Me.repositoryItemCheckEdit1
        Me.AddendagridColumn.FieldName = "Addenda"
        Me.AddendagridColumn.Name = "AddendagridColumn"
        '
        'repositoryItemCheckEdit1
        '
        Me.repositoryItemCheckEdit1.AutoHeight = False
        Me.repositoryItemCheckEdit1.Name = "repositoryItemCheckEdit1"
        '
        'TotalDePagosGenericosGridColumn
        '
        Me.TotalDePagosGenericosGridColumn.Caption = "Total Pagos"
        Me.TotalDePagosGenericosGridColumn.DisplayFormat.FormatString = "C"
        Me.TotalDePagosGenericosGridColumn.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Custom
        Me.TotalDePagosGenericosGridColumn.FieldName = "TotalDePagosGenericos"
        Me.TotalDePagosGenericosGridColumn.Name = "TotalDePagosGenericosGridColumn"
        Me.TotalDePagosGenericosGridColumn.OptionsColumn.AllowEdit = False
        Me.TotalDePagosGenericosGridColumn.OptionsColumn.ReadOnly = True
        Me.TotalDePagosGenericosGridColumn.Summary.AddRange(New DevExpress.XtraGrid.GridSummaryItem() {New DevExpress.XtraGrid.GridColumnSummaryItem(DevExpress.Data.SummaryItemType.Sum, "TotalDePagosGenericos", "{0:C}")})
        '
        'TotalDePagosGridColumn
        '
        Me.TotalDePagosGridColumn.Caption = "Total Complementos"
        Me.TotalDePagosGridColumn.DisplayFormat.FormatString = "C"
        Me.TotalDePagosGridColumn.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Custom
        Me.TotalDePagosGridColumn.FieldName = "TotalDePagos"
        Me.TotalDePagosGridColumn.Name = "TotalDePagosGridColumn"
        Me.TotalDePagosGridColumn.Summary.AddRange(New DevExpress.XtraGrid.GridSummaryItem() {New DevExpress.XtraGrid.GridColumnSummaryItem(DevExpress.Data.SummaryItemType.Sum, "TotalDePagos", "{0:C}")})
        '
        'TotalDeNotasGridColumn
        '
        Me.TotalDeNotasGridColumn.Caption = "Total Notas"
        Me.TotalDeNotasGridColumn.DisplayFormat.FormatString = "C"
        Me.TotalDeNotasGridColumn.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Custom
        Me.TotalDeNotasGridColumn.FieldName = "TotalDeNotas"
        Me.TotalDeNotasGridColumn.Name = "TotalDeNotasGridColumn"
        Me.TotalDeNotasGridColumn.Summary.AddRange(New DevExpress.XtraGrid.GridSummaryItem() {New DevExpress.XtraGrid.GridColumnSummaryItem(DevExpress.Data.SummaryItemType.Sum, "TotalDeNotas", "{0:C}")})
        '
        'TotalPagadoGridColumn
        '
        Me.TotalPagadoGridColumn.Caption = "Total Pagado"
        Me.TotalPagadoGridColumn.DisplayFormat.FormatString = "C"
        Me.TotalPagadoGridColumn.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Custom
        Me.TotalPagadoGridColumn.FieldName = "TotalPagado"
        Me.TotalPagadoGridColumn.Name = "TotalPagadoGridColumn"
        Me.TotalPagadoGridColumn.OptionsColumn.AllowEdit = False
        Me.TotalPagadoGridColumn.OptionsColumn.ReadOnly = True
        '
        'SaldoGridColumn
        '
        Me.SaldoGridColumn.Caption = "Saldo"
        Me.SaldoGridColumn.DisplayFormat.FormatString = "C"
        Me.SaldoGridColumn.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Custom
        Me.SaldoGridColumn.FieldName = "Saldo"
        Me.SaldoGridColumn.Name = "SaldoGridColumn"
        Me.SaldoGridColumn.OptionsColumn.AllowEdit = False
        Me.SaldoGridColumn.OptionsColumn.ReadOnly = True
        '
        'EstatusCancelaciongridColumn
        '
        Me.EstatusCancelaciongridColumn.Caption = "Estatus Cancelación"
        Me.EstatusCancelaciongridColumn.FieldName = "EstatusCancelacion"
        Me.EstatusCancelaciongridColumn.Name = "EstatusCancelaciongridColumn"
        Me.EstatusCancelaciongridColumn.Visible = True
        Me.EstatusCancelaciongridColumn.VisibleIndex = 19
        '
        'PagadoGridColumn
        '
        Me.PagadoGridColumn.Caption = "Pagado"
        Me.PagadoGridColumn.FieldName = "Pagado"
        Me.PagadoGridColumn.Name = "PagadoGridColumn"
        Me.PagadoGridColumn.OptionsColumn.AllowEdit = False
        Me.PagadoGridColumn.OptionsColumn.ReadOnly = True
        '
        'SATGridColumn
        '
        Me.SATGridColumn.Caption = "SAT"
        Me.SATGridColumn.ColumnEdit = Me.SATRepositoryItemCheckEdit
        Me.SATGridColumn.FieldName = "AuditaNet"
        Me.SATGridColumn.Name = "SATGridColumn"
        Me.SATGridColumn.Visible = True
        Me.SATGridColumn.VisibleIndex = 21
        '
        'EmpresaGridColumn
        '
        Me.EmpresaGridColumn.Caption = "Empresa"
        Me.EmpresaGridColumn.ColumnEdit = Me.EmpresaRepositoryItemCheckEdit
        Me.EmpresaGridColumn.FieldName = "Guardata"
        Me.EmpresaGridColumn.Name = "EmpresaGridColumn"
        Me.EmpresaGridColumn.Visible = True
        Me.EmpresaGridColumn.VisibleIndex = 22
        '
        'splashScreenManager1
        '
        Me.splashScreenManager1.ClosingDelay = 500
        '
        'RibbonPage1
        '
        Me.RibbonPage1.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.RibbonPageGroup1, Me.RibbonPageGroup2, Me.RibbonPageGroup3, Me.RibbonPageGroup4})
        Me.RibbonPage1.Name = "RibbonPage1"
        Me.RibbonPage1.Text = "Opciones"
        '
        'RibbonPageGroup1
        '
        Me.RibbonPageGroup1.ItemLinks.Add(Me.VerXMLBarButtonItem)
        Me.RibbonPageGroup1.ItemLinks.Add(Me.VerPrintFormatBarButtonItem)
        Me.RibbonPageGroup1.Name = "RibbonPageGroup1"
        Me.RibbonPageGroup1.Text = "Visores"
        '
        'VerXMLBarButtonItem
        '
        Me.VerXMLBarButtonItem.Caption = "Ver XML"
        Me.VerXMLBarButtonItem.Id = 10
        Me.VerXMLBarButtonItem.ImageOptions.LargeImageIndex = 5
        Me.VerXMLBarButtonItem.Name = "VerXMLBarButtonItem"
        '
        'VerPrintFormatBarButtonItem
        '
        Me.VerPrintFormatBarButtonItem.Caption = "Ver Formato"
        Me.VerPrintFormatBarButtonItem.Id = 11
        Me.VerPrintFormatBarButtonItem.ImageOptions.LargeImageIndex = 7
        Me.VerPrintFormatBarButtonItem.Name = "VerPrintFormatBarButtonItem"
        '
        'RibbonPageGroup2
        '
        Me.RibbonPageGroup2.ItemLinks.Add(Me.DownloadXMLBarButtonItem)
        Me.RibbonPageGroup2.ItemLinks.Add(Me.DownloadPDFBarButtonItem)
        Me.RibbonPageGroup2.Name = "RibbonPageGroup2"
        Me.RibbonPageGroup2.Text = "Descargas"
        '
        'DownloadXMLBarButtonItem
        '
        Me.DownloadXMLBarButtonItem.Caption = "Descargar XML"
        Me.DownloadXMLBarButtonItem.Id = 12
        Me.DownloadXMLBarButtonItem.ImageOptions.LargeImageIndex = 8
        Me.DownloadXMLBarButtonItem.Name = "DownloadXMLBarButtonItem"
        '
        'DownloadPDFBarButtonItem
        '
        Me.DownloadPDFBarButtonItem.Caption = "Descargar PDF"
        Me.DownloadPDFBarButtonItem.Id = 13
        Me.DownloadPDFBarButtonItem.ImageOptions.LargeImageIndex = 8
        Me.DownloadPDFBarButtonItem.Name = "DownloadPDFBarButtonItem"
        '
        'RibbonPageGroup3
        '
        Me.RibbonPageGroup3.ItemLinks.Add(Me.CancelBarButtonItem)
        Me.RibbonPageGroup3.ItemLinks.Add(Me.PendingCancellationsBarButtonItem)
        Me.RibbonPageGroup3.Name = "RibbonPageGroup3"
        Me.RibbonPageGroup3.Text = "Operaciones"
        '
        'CancelBarButtonItem
        '
        Me.CancelBarButtonItem.Caption = "Cancelar"
        Me.CancelBarButtonItem.Id = 14
        Me.CancelBarButtonItem.ImageOptions.LargeImageIndex = 4
        Me.CancelBarButtonItem.Name = "CancelBarButtonItem"
        '
        'PendingCancellationsBarButtonItem
        '
        Me.PendingCancellationsBarButtonItem.Caption = "Cancelaciones Pendientes"
        Me.PendingCancellationsBarButtonItem.Id = 15
        Me.PendingCancellationsBarButtonItem.ImageOptions.LargeImageIndex = 4
        Me.PendingCancellationsBarButtonItem.Name = "PendingCancellationsBarButtonItem"
        '
        'RibbonPageGroup4
        '
        Me.RibbonPageGroup4.ItemLinks.Add(Me.FilterBarButtonItem)
        Me.RibbonPageGroup4.ItemLinks.Add(Me.SearchBarButtonItem)
        Me.RibbonPageGroup4.ItemLinks.Add(Me.ExportExcelBarButtonItem)
        Me.RibbonPageGroup4.Name = "RibbonPageGroup4"
        Me.RibbonPageGroup4.Text = "Opciones Grid"
        '
        'FilterBarButtonItem
        '
        Me.FilterBarButtonItem.Caption = "Filter"
        Me.FilterBarButtonItem.Id = 16
        Me.FilterBarButtonItem.ImageOptions.LargeImageIndex = 6
        Me.FilterBarButtonItem.Name = "FilterBarButtonItem"
        '
        'SearchBarButtonItem
        '
        Me.SearchBarButtonItem.Caption = "Buscar"
        Me.SearchBarButtonItem.Id = 17
        Me.SearchBarButtonItem.ImageOptions.LargeImageIndex = 1
        Me.SearchBarButtonItem.Name = "SearchBarButtonItem"
        '
        'ExportExcelBarButtonItem
        '
        Me.ExportExcelBarButtonItem.Caption = "Exportar Excel"
        Me.ExportExcelBarButtonItem.Id = 18
        Me.ExportExcelBarButtonItem.ImageOptions.LargeImageIndex = 0
        Me.ExportExcelBarButtonItem.Name = "ExportExcelBarButtonItem"
        '
        'Largeimage
        '
        Me.Largeimage.ImageSize = New System.Drawing.Size(32, 32)
        Me.Largeimage.ImageStream = CType(resources.GetObject("Largeimage.ImageStream"), DevExpress.Utils.ImageCollectionStreamer)
        Me.Largeimage.Images.SetKeyName(0, "2.png")
        Me.Largeimage.Images.SetKeyName(1, "4.png")
        Me.Largeimage.Images.SetKeyName(2, "5.png")
        Me.Largeimage.Images.SetKeyName(3, "6.png")
        Me.Largeimage.Images.SetKeyName(4, "Documents Delete.png")
        Me.Largeimage.Images.SetKeyName(5, "xml.png")
        Me.Largeimage.Images.SetKeyName(6, "filter.png")
        Me.Largeimage.Images.SetKeyName(7, "report-icon.png")
        Me.Largeimage.Images.SetKeyName(8, "download.png")
        '
        'OrigenlabelControl
        '
        Me.OrigenlabelControl.Location = New System.Drawing.Point(459, 10)
        Me.OrigenlabelControl.Name = "OrigenlabelControl"
        Me.OrigenlabelControl.Size = New System.Drawing.Size(0, 13)
        Me.OrigenlabelControl.TabIndex = 26
        '
        'splitContainerControl1
        '
        Me.splitContainerControl1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom)  _
        Or System.Windows.Forms.AnchorStyles.Left)  _
        Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.splitContainerControl1.Location = New System.Drawing.Point(-4, 33)
        Me.splitContainerControl1.Name = "splitContainerControl1"
        '
        'splitContainerControl1.Panel1
        '
        Me.splitContainerControl1.Panel1.Text = "Panel1"
        '
        'splitContainerControl1.Panel2
        '
        Me.splitContainerControl1.Panel2.Controls.Add(Me.ImportGrid2Control1)
        Me.splitContainerControl1.Panel2.Text = "Panel2"
        Me.splitContainerControl1.Size = New System.Drawing.Size(1018, 378)
        Me.splitContainerControl1.SplitterPosition = 6
        Me.splitContainerControl1.TabIndex = 25
        Me.splitContainerControl1.Text = "splitContainerControl1"
        '
        'MonthComboBoxEdit
        '
        Me.MonthComboBoxEdit.Location = New System.Drawing.Point(188, 7)
        Me.MonthComboBoxEdit.Name = "MonthComboBoxEdit"
        Me.MonthComboBoxEdit.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.MonthComboBoxEdit.Properties.Items.AddRange(New Object() {"Enero", "Febrero", "Marzo", "Abril", "Mayo", "Junio", "Julio", "Agosto", "Septiembre", "Octubre", "Noviembre", "Diciembre"})
        Me.MonthComboBoxEdit.Properties.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.DisableTextEditor
        Me.MonthComboBoxEdit.Size = New System.Drawing.Size(100, 20)
        Me.MonthComboBoxEdit.TabIndex = 24
        '
        'LabelControl2
        '
        Me.LabelControl2.Location = New System.Drawing.Point(159, 10)
        Me.LabelControl2.Name = "LabelControl2"
        Me.LabelControl2.Size = New System.Drawing.Size(23, 13)
        Me.LabelControl2.TabIndex = 23
        Me.LabelControl2.Text = "Mes:"
        '
        'LabelControl1
        '
        Me.LabelControl1.Location = New System.Drawing.Point(5, 10)
        Me.LabelControl1.Name = "LabelControl1"
        Me.LabelControl1.Size = New System.Drawing.Size(23, 13)
        Me.LabelControl1.TabIndex = 22
        Me.LabelControl1.Text = "Año:"
        '
        'SearchSimpleButton
        '
        Me.SearchSimpleButton.Location = New System.Drawing.Point(314, 6)
        Me.SearchSimpleButton.Name = "SearchSimpleButton"
        Me.SearchSimpleButton.Size = New System.Drawing.Size(75, 23)
        Me.SearchSimpleButton.TabIndex = 21
        Me.SearchSimpleButton.Text = "Buscar"
        '
        'AnioSpinEdit
        '
        Me.AnioSpinEdit.EditValue = New Decimal(New Integer() {0, 0, 0, 0})
        Me.AnioSpinEdit.Location = New System.Drawing.Point(37, 7)
        Me.AnioSpinEdit.Name = "AnioSpinEdit"
        Me.AnioSpinEdit.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton()})
        Me.AnioSpinEdit.Properties.DisplayFormat.FormatString = "{0:F0}"
        Me.AnioSpinEdit.Properties.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric
        Me.AnioSpinEdit.Properties.IsFloatValue = False
        Me.AnioSpinEdit.Properties.Mask.EditMask = "F00"
        Me.AnioSpinEdit.Size = New System.Drawing.Size(100, 20)
        Me.AnioSpinEdit.TabIndex = 20
        '
        'CancelacionCfdiForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1010, 578)
        Me.DescripcionFormulario = "Este formulario obtiene las facturas emitidas a clientes con sus documentos relac" & _
"ionados."
        Me.FechaCreacionFormulario = New Date(2022, 3, 23, 23, 59, 59, 0)
        Me.FechaModificacionFormulario = New Date(2022, 3, 9, 14, 3, 42, 0)
        Me.IconOptions.Icon = CType(resources.GetObject("xCNC100010.IconOptions.Icon"), System.Drawing.Icon)
        Me.Name = "xCNC100010"
        Me.ProgramadorAutor = "Ing. Luis Mora"
        Me.ProgramadorUltimaModificación = "Ing. Luis Mora"
        Me.Text = "Facturas Emitidas"
        CType(Me.RibbonControl, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ClientPanel, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ClientPanel.ResumeLayout(False)
        Me.ClientPanel.PerformLayout()
        CType(Me.GeneralSmallImageCollection, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.RepositoryItemProgressBar1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PagosGridView, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.repositoryItemCheckEdit2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.SATRepositoryItemCheckEdit, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.EmpresaRepositoryItemCheckEdit, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ImportGrid2Control1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NotasDeCreditoGridView, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NCSATRepositoryItemCheckEdit, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ImportGrid1View, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.AgrupacionRepositoryItemLookUpEdit, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.IsCancelledRepositoryItemCheckEdit, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.RepositoryItemMemoEdit1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.IsValidRepositoryItemCheckEdit, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PolizaGeneradaRepositoryItemCheckEdit, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.repositoryItemCheckEdit1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Largeimage, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.splitContainerControl1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.splitContainerControl1.ResumeLayout(False)
        CType(Me.MonthComboBoxEdit.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.AnioSpinEdit.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
