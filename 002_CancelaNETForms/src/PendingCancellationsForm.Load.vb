Imports LORVAVEX.PROCNASA.BackgroundTask
Imports LORVAVEX.MINETRA.Satelites.Facturak.EntityObjects

''' <summary>
''' The start of the pending-cancellations screen read from the SAT portal (xCNP110111): the modes
''' the menu sets, the queue of UUIDs for AuditaNET, and the load that reads the configuration,
''' lists the pending requests and, when asked, starts the SAT query at once.
''' </summary>
Partial Public Class PendingCancellationsForm
    Public Property TipoPendiente As CLS_FacturasCancelacion_Info.eTipoCancelacion
    ''' <summary>Unattended run: errors go to the daily log and the screen closes when the SAT query ends.</summary>
    Public Property ProcessAuto As Boolean
    ''' <summary>Starts the SAT query as soon as the screen opens.</summary>
    Public Property ExecuteClic As Boolean
    ''' <summary>Started for the web service: the SAT query starts at once and the screen closes when it ends.</summary>
    Public Property isWSC As Boolean
    ''' <summary>0 until the queued UUIDs have been sent once; AutoCompletarInformacionComprobantes queues only at 0.</summary>
    Public Property ContAuto As Integer
    ''' <summary>The UUIDs no source holds, comma-separated, waiting to be queued for AuditaNET.</summary>
    Public Property EnviarUUID As String = String.Empty
    ''' <summary>Project (ProjectCode) and its comma-separated UUIDs to download with AuditaNET.exe.</summary>
    Public Property ProjectandUUIDs As New Dictionary(Of String, String)

    ''' <summary>The project whose connection is in force.</summary>
    Public ReadOnly Property Project As String
        Get
            Return CStr(LORVAVEX.PROCNASA.[GLOBAL].CONFIG.ProjectCode)
        End Get
    End Property

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub xCNP110111_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        FormNameBarStaticItem.Caption = Me.Name
        path = IO.Path.Combine(Application.StartupPath, "LogWSC")
        BitProcessAuto = IO.Path.Combine(Application.StartupPath, "LogWSC", "Automatico")
        LoadingSplash = New LORVAVEX.PROCNASA.Controls.CTRL_LoadingSplash(Me)
        splash = New DevExpress.XtraSplashScreen.SplashScreenManager(Me, GetType(LORVAVEX.MINETRA.WinForms.WaitForm1), True, False)
        Callback = New CLS_BackgroundCallBack
        AddHandler Callback.GralCallBack, AddressOf callback_GralCallBack
        LoadedUUIDsDictionary = New Dictionary(Of String, List(Of String))
        Try
            LoadXMLConfig()
        Catch ex As Exception
            MessageBox.Show(String.Format("xCNP110111_Load: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End Try
        ActualizarTabla()
        If ExecuteClic OrElse isWSC Then BeginInvoke(New MethodInvoker(AddressOf ConsultarSat))
    End Sub

    Private Sub ConsultarSat()
        Try
            LoginSat()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
End Class
