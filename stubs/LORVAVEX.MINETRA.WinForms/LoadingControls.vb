' Stand-in for the maker's loading overlays LORVAVEX.PROCNASA.Controls.CTRL_LoadingSplash and
' LORVAVEX.EVRERA.Controls.CTRL_LoadingSplash (a panel over a form with a caption, a description
' and a progress bar), and for AuditaNET.Controls.ctrlProgress (a progress bar with a caption).
' Written from this project's callers. Calls from other threads are carried to the form's thread.

Namespace LORVAVEX.MINETRA.WinForms.Common

    ''' <summary>A panel shown over the middle of a form while work runs.</summary>
    Public MustInherit Class LoadingSplashPanel
        Private ReadOnly owner As Form
        Private ReadOnly panel As New Panel With {.Size = New Size(320, 92), .BorderStyle = BorderStyle.FixedSingle, .BackColor = SystemColors.Window, .Visible = False, .Padding = New Padding(10, 6, 10, 8)}
        Private ReadOnly captionLabel As New Label With {.Dock = DockStyle.Top, .Height = 26, .Font = New Font(SystemFonts.DefaultFont.FontFamily, 10, FontStyle.Bold), .TextAlign = ContentAlignment.MiddleLeft}
        Private ReadOnly descriptionLabel As New Label With {.Dock = DockStyle.Top, .Height = 22, .TextAlign = ContentAlignment.MiddleLeft}
        Private ReadOnly bar As New ProgressBar With {.Dock = DockStyle.Bottom, .Height = 16, .Style = ProgressBarStyle.Marquee, .Minimum = 0, .Maximum = 100}

        Protected Sub New(owner As Form, alignment As DevExpress.Utils.HorzAlignment)
            Me.owner = owner
            Dim align = If(alignment = DevExpress.Utils.HorzAlignment.Far, ContentAlignment.MiddleRight, If(alignment = DevExpress.Utils.HorzAlignment.Center, ContentAlignment.MiddleCenter, ContentAlignment.MiddleLeft))
            captionLabel.TextAlign = align
            descriptionLabel.TextAlign = align
            panel.Controls.Add(bar)
            panel.Controls.Add(descriptionLabel)
            panel.Controls.Add(captionLabel)
        End Sub

        Private Sub OnUi(action As Action)
            If owner Is Nothing OrElse owner.IsDisposed Then Return
            If owner.IsHandleCreated AndAlso owner.InvokeRequired Then
                owner.Invoke(action)
            Else
                action()
            End If
        End Sub

        Public Sub Show(caption As String, description As String)
            OnUi(Sub()
                     If panel.Parent Is Nothing Then owner.Controls.Add(panel)
                     captionLabel.Text = caption
                     descriptionLabel.Text = description
                     panel.Location = New Point(Math.Max(0, (owner.ClientSize.Width - panel.Width) \ 2), Math.Max(0, (owner.ClientSize.Height - panel.Height) \ 2))
                     panel.Visible = True
                     panel.BringToFront()
                     panel.Refresh()
                 End Sub)
        End Sub

        Public Sub Hide()
            OnUi(Sub()
                     panel.Visible = False
                     bar.Style = ProgressBarStyle.Marquee
                 End Sub)
        End Sub

        Public ReadOnly Property Visible As Boolean
            Get
                Return panel.Visible
            End Get
        End Property

        Public Sub SetCaption(caption As String)
            OnUi(Sub()
                     captionLabel.Text = caption
                     panel.Refresh()
                 End Sub)
        End Sub

        Public Sub SetDescription(description As String)
            OnUi(Sub()
                     descriptionLabel.Text = description
                     panel.Refresh()
                 End Sub)
        End Sub

        ''' <summary>Shows a percentage (0 to 100) instead of the moving bar.</summary>
        Public Sub SetProgressValue(value As Integer)
            OnUi(Sub()
                     bar.Style = ProgressBarStyle.Continuous
                     bar.Value = Math.Max(0, Math.Min(100, value))
                     panel.Refresh()
                 End Sub)
        End Sub
    End Class

End Namespace

Namespace LORVAVEX.PROCNASA.Controls

    Public Class CTRL_LoadingSplash
        Inherits LORVAVEX.MINETRA.WinForms.Common.LoadingSplashPanel

        Public Enum eLoadingType
            General = 0
            General_Cancel_Cancel = 1
        End Enum

        Public ReadOnly Property LoadingType As eLoadingType

        Public Sub New(owner As Form)
            Me.New(owner, eLoadingType.General, DevExpress.Utils.HorzAlignment.Default)
        End Sub

        Public Sub New(owner As Form, loadingType As eLoadingType, alignment As DevExpress.Utils.HorzAlignment)
            MyBase.New(owner, alignment)
            Me.LoadingType = loadingType
        End Sub
    End Class

End Namespace

Namespace LORVAVEX.EVRERA.Controls

    Public Class CTRL_LoadingSplash
        Inherits LORVAVEX.MINETRA.WinForms.Common.LoadingSplashPanel

        Public Enum eLoadingType
            Form = 0
            CIRCULAR = 1
        End Enum

        Public ReadOnly Property LoadingType As eLoadingType

        Public Sub New(owner As Form)
            Me.New(owner, eLoadingType.Form, DevExpress.Utils.HorzAlignment.Default)
        End Sub

        Public Sub New(owner As Form, loadingType As eLoadingType, alignment As DevExpress.Utils.HorzAlignment)
            MyBase.New(owner, alignment)
            Me.LoadingType = loadingType
        End Sub
    End Class

End Namespace

Namespace AuditaNET.Controls

    ''' <summary>A progress bar with a caption, for the steps of the SAT portal process.</summary>
    Public Class ctrlProgress
        Inherits UserControl

        Private ReadOnly captionLabel As New Label With {.Dock = DockStyle.Top, .Height = 18}
        Private ReadOnly bar As New ProgressBar With {.Dock = DockStyle.Fill, .Minimum = 0, .Maximum = 100}

        Public Sub New()
            Size = New Size(300, 42)
            Controls.Add(bar)
            Controls.Add(captionLabel)
        End Sub

        Public Property Caption As String
            Get
                Return captionLabel.Text
            End Get
            Set(value As String)
                captionLabel.Text = value
            End Set
        End Property

        Public Property Value As Integer
            Get
                Return bar.Value
            End Get
            Set(v As Integer)
                bar.Value = Math.Max(bar.Minimum, Math.Min(bar.Maximum, v))
            End Set
        End Property
    End Class

End Namespace
