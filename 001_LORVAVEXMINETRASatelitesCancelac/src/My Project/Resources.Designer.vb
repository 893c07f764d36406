' Typed access to this part's resources (Resources.resx): the invoice grid's two layouts and the
' ribbon images (blank placeholders).
Namespace My.Resources
    Friend Module Resources
        Private resourceMan As Global.System.Resources.ResourceManager
        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then resourceMan = New Global.System.Resources.ResourceManager("LORVAVEX.MINETRA.Satelites.Cancelaciones.WinForms.Forms.Resources", GetType(Resources).Assembly)
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property FacturaEgreso() As String
            Get
                Return ResourceManager.GetString("FacturaEgreso", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FacturaIngreso() As String
            Get
                Return ResourceManager.GetString("FacturaIngreso", resourceCulture)
            End Get
        End Property

        Private Function Image(name As String) As Global.System.Drawing.Bitmap
            Return CType(ResourceManager.GetObject(name, resourceCulture), Global.System.Drawing.Bitmap)
        End Function

        Friend ReadOnly Property Symbol_Check() As Global.System.Drawing.Bitmap
            Get
                Return Image("Symbol_Check")
            End Get
        End Property

        Friend ReadOnly Property _2() As Global.System.Drawing.Bitmap
            Get
                Return Image("_2")
            End Get
        End Property

        Friend ReadOnly Property _4() As Global.System.Drawing.Bitmap
            Get
                Return Image("_4")
            End Get
        End Property

        Friend ReadOnly Property _5() As Global.System.Drawing.Bitmap
            Get
                Return Image("_5")
            End Get
        End Property

        Friend ReadOnly Property _6() As Global.System.Drawing.Bitmap
            Get
                Return Image("_6")
            End Get
        End Property
    End Module
End Namespace
