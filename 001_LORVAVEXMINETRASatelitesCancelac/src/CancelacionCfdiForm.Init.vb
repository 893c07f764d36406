' Sets up the cancellation form: it selects the current period, re-runs the form load and search
' while keeping the chosen month and year, restores grid column layouts, and applies user
' permissions. Grid layouts are read from XML files in the startup folder. Each file is first
' written from an embedded resource when it is missing. The origin label text is built as a
' quoted, comma-separated list, which LoadUserPermissions extends. reloadData relies on the form's
' load handler and search button, and sets the shared bEnableEvents flag around them.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml
Imports System.Xml.XPath
Imports DevExpress.Utils.Extensions
Imports LORVAVEX.MINETRA.CoreFoundation.Framework.Common
Imports LORVAVEX.MINETRA.CoreFoundation.Framework.Data
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.Data
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eFiscal.Import
Imports LORVAVEX.MINETRA.CoreFoundation.eFiscal
Imports LORVAVEX.PROCNASA.Classes
Imports LORVAVEX.MINETRA.CoreFoundation.eFiscal.Core
Imports LORVAVEX.MINETRA.WinForms
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.CoreFoundation.eFiscal.Comprobante
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Framework.Core.DataObjects

Partial Public Class CancelacionCfdiForm
    Inherits eBookGeneralRibbonForm

    Private WithEvents IsCancelledRepositoryItemCheckEdit As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Private WithEvents PorcentajeISHGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Private WithEvents AddendagridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Private WithEvents repositoryItemCheckEdit1 As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Private WithEvents TotalDePagosGenericosGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Private WithEvents TotalDePagosGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Private WithEvents TotalDeNotasGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Private WithEvents TotalPagadoGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Private WithEvents SaldoGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Private WithEvents EstatusCancelaciongridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Private WithEvents PagadoGridColumn As DevExpress.XtraGrid.Columns.GridColumn

    Private dtImpuestos As DataTable = New DataTable()                                                  'Datatable que almacena los distintos distintos impuestos
    Private dtFacturasImpuestos As DataTable = New DataTable()                                          'Datatable que almacena los taxas para guardarse en ccodetaxas
    Private columnasNuevas As New List(Of String)                                                       'Almacena las columnas de impuestos del datatable impuestos que se van a crear en el gridview
    Dim OutputNameFormat As String = String.Empty
    Dim ReportNameComprobante As String = String.Empty
    Dim ReportNameRecibo As String = String.Empty
    Dim ReportNameGenericPayments As String = String.Empty
    Dim ReportBal As New CLS_ReportBAL

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub loadActualDate()

        'Carga el año y mes actual en los controles correspondientes
        AnioSpinEdit.EditValue = Date.Now.Year
        ' The month combo is zero-based, so the month number is shifted down by one; for example,
        ' March (3) selects index 2.
        MonthComboBoxEdit.SelectedIndex = Date.Now.Month - 1

    End Sub

    Private Sub reloadData()

        ' bEnableEvents is True while the load handler and search run, and is set to False at the
        ' end whatever its value was before.
        bEnableEvents = True

        ' The month and year are captured before the load handler runs and written back
        ' afterwards, so the search uses the period the user had chosen. A month must be selected,
        ' or SelectedItem.ToString fails here.
        Dim titleMonth As String = MonthComboBoxEdit.SelectedItem.ToString()
        Dim yearNumeric As Integer = Convert.ToInt32(AnioSpinEdit.EditValue)

        CancelacionCfdiForm_Load(Me, New EventArgs())

        AnioSpinEdit.EditValue = yearNumeric
        MonthComboBoxEdit.SelectedItem = titleMonth

        ' PerformClick runs the search button's Click handler synchronously, with the restored
        ' period already in the editors.
        SearchSimpleButton.PerformClick()

        bEnableEvents = False

    End Sub

    Private Sub verifyGridLayout(origen As String, tipoComprobante As String)

        'Lee el appStartup path para obtener la ruta en donde se almacena la cache de la aplicación y posteriormente
        'verificará que el archivo existe
        Dim appStartupPath = Application.StartupPath

        Dim reciboPath = Path.Combine(appStartupPath, "Recibo1.xml")
        Dim facturaPath = Path.Combine(appStartupPath, "Factura1.xml")

        Dim reciboPathXLS = Path.Combine(appStartupPath, "Recibo11.xml")
        Dim facturaPathXLS = Path.Combine(appStartupPath, "Factura11.xml")

        Dim reciboPathCLI = Path.Combine(appStartupPath, "Recibo11.xml")
        Dim facturaPathCLI = Path.Combine(appStartupPath, "Factura12.xml")

        Dim xmlDocument As New XmlDocument


        ' The comparison is exact and case-sensitive, so any other value, including "Ingreso",
        ' loads the egreso layout.
        If String.Equals(tipoComprobante, "INGRESO") Then
            ' The layout file is written from the embedded resource only when it is absent. Once
            ' it exists, it is reused as is, and later changes to the resource have no effect
            ' until the file is deleted.
            If (Not File.Exists(facturaPathXLS)) Then
                xmlDocument.LoadXml(My.Resources.FacturaIngreso)
                xmlDocument.Save(facturaPathXLS)

            End If
            ImportGrid1View.RestoreLayoutFromXml(facturaPathXLS)
        Else
            If (Not File.Exists(facturaPathCLI)) Then
                xmlDocument.LoadXml(My.Resources.FacturaEgreso)
                xmlDocument.Save(facturaPathCLI)
            End If
            ImportGrid1View.RestoreLayoutFromXml(facturaPathCLI)
        End If
    End Sub

    Private Sub verifyGridLayout(origen As String)
        ' Only an exact "Clientes" match swaps the columns to show the receptor instead of the
        ' emisor. Any other origin leaves column visibility as it was.
        If String.Equals(origen, "Clientes".Trim) Then

            RFCEmisorGridColumn.Visible = False
            RazonSocialEmisorGridColumn.Visible = False
            RFCReceptorGridColumn.Visible = True
            RazonSocialReceptorGridColumn.Visible = True

        End If

    End Sub

    Private Sub LoadUserPermissions()
        Try
            Dim permissionBal As New CLS_PermissionBAL
            Dim myCls_permisos As CLS_PERMISOS = permissionBal.GetUserPermissionsOverAuditaNet()

            If myCls_permisos IsNot Nothing Then
                ' Only the first permission entry is checked. When it is True, 'Clientes' is
                ' appended with its quotes. An empty label becomes 'Clientes', and a label holding
                ' 'X' becomes 'X','Clientes'. Each call appends again.
                If myCls_permisos(0) = True Then
                    OrigenlabelControl.Text += If(Not OrigenlabelControl.Text = String.Empty, ",'Clientes'", "'Clientes'")
                End If
            End If
        Catch ex As Exception
            ' Failures are only shown to the user and are not rethrown, so the label stays as it
            ' was and the form keeps running.
            MessageBox.Show(String.Format("LoadUserPermissions: {0}", ex.Message))
        End Try
    End Sub
End Class
