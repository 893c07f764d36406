Imports LORVAVEX.PROCNASA.BackgroundTask
Imports LORVAVEX.MINETRA.Satelites.Facturak.EntityObjects

''' <summary>
''' The monitor's start: the pending type it shows, the designer's one undeclared button, and the
''' load that reads the configured projects and lists their pending cancellations through the
''' callback steps LoadPendientes sends.
''' </summary>
Partial Public Class CancelacionMonitorForm
    Public Property TipoPendiente As CLS_FacturasCancelacion_Info.eTipoCancelacion
    Friend WithEvents DocumentationSupportBarButtonItem As DevExpress.XtraBars.BarButtonItem

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub CancelacionMonitorForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        FormNameBarStaticItem.Caption = Me.Name
        splash = New DevExpress.XtraSplashScreen.SplashScreenManager(Me, GetType(LORVAVEX.MINETRA.WinForms.WaitForm1), True, False)
        Callback = New CLS_BackgroundCallBack
        AddHandler Callback.GralCallBack, AddressOf Callback_GralCallBack
        Try
            LoadXMLConfig()
            LoadPendientes()
        Catch ex As Exception
            MessageBox.Show($"CancelacionMonitorForm_Load: {ex.Message}", "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Callback_GralCallBack(sender As Object, e As CLS_BackgroundResponse)
        Select Case e.Response.StepCustom
            Case "SHOWLOADING"
                bEnableEvents = False
                splash.ShowWaitForm()
            Case "HIDELOADING"
                If splash.IsSplashFormVisible Then splash.CloseWaitForm()
                bEnableEvents = True
            Case "PROGRESS"
                If Not splash.IsSplashFormVisible Then Return
                splash.SetWaitFormCaption(e.Response.MssgGral)
                splash.SetWaitFormDescription(e.Response.MssgDet)
            Case "ADDCOLUMN"
                FacturasGridView.Columns.Add(CType(e.Response.Obj, DevExpress.XtraGrid.Columns.GridColumn))
            Case "SHOWCOLUMN"
                EnProduccionGridColumn.Visible = True
                EnProduccionGridColumn.Group()
                EnProduccionGridColumn.GroupIndex = 0
            Case "SHOWFORM"
                FacturasGridControl.DataSource = e.Response.Obj
            Case "ERROR"
                MessageBox.Show(e.Response.StrValue, "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Select
    End Sub
End Class
