' Typed access to this part's resources (Resources.resx): the local parameters file, the SQL of the SAT seals
' table and of the pending-cancellations procedure, and the menu images (blank placeholders).
Namespace My.Resources
    Friend Module Resources
        Private resourceMan As Global.System.Resources.ResourceManager
        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then resourceMan = New Global.System.Resources.ResourceManager("LORVAVEX.MINETRA.Satelites.CancelaNET.Resources", GetType(Resources).Assembly)
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property ParametrosCancelaNET() As String
            Get
                Return ResourceManager.GetString("ParametrosCancelaNET", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CreateTableSATsellos() As String
            Get
                Return ResourceManager.GetString("CreateTableSATsellos", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SP_CancelaNet_CancelacionesPendientes() As String
            Get
                Return ResourceManager.GetString("SP_CancelaNet_CancelacionesPendientes", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Configuration_Wizard() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Configuration_Wizard", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Company() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Company", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property cancellation() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("cancellation", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property report() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("report", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Verification() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Verification", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
