' Typed access to this part's resources (Resources.resx): the SQL templates of CLS_gMaestraSAT_DAL.
Namespace My.Resources
    Friend Module Resources
        Private resourceMan As Global.System.Resources.ResourceManager
        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then resourceMan = New Global.System.Resources.ResourceManager("LORVAVEX.MINETRA.Satelites.Cancelaciones.Core.Resources", GetType(Resources).Assembly)
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property scr_ComprobantesAuditaNet_Cancelaciones() As String
            Get
                Return ResourceManager.GetString("scr_ComprobantesAuditaNet_Cancelaciones", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property scr_ComprobantesGuardata_Cancelaciones() As String
            Get
                Return ResourceManager.GetString("scr_ComprobantesGuardata_Cancelaciones", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property scr_NotasCreditoAuditaNet_Cancelaciones() As String
            Get
                Return ResourceManager.GetString("scr_NotasCreditoAuditaNet_Cancelaciones", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property scr_NotasCreditoGuardata_Cancelaciones() As String
            Get
                Return ResourceManager.GetString("scr_NotasCreditoGuardata_Cancelaciones", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property scr_PagosAuditaNet_Cancelaciones() As String
            Get
                Return ResourceManager.GetString("scr_PagosAuditaNet_Cancelaciones", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property scr_PagosGuardata_Cancelaciones() As String
            Get
                Return ResourceManager.GetString("scr_PagosGuardata_Cancelaciones", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
