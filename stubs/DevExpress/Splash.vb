' Stand-in for DevExpress XtraSplashScreen (SplashScreenManager) and XtraWaitForm (WaitForm): the
' manager shows a wait form of the given type over its owner, with a caption and a description
' that can change while work runs. Calls from other threads are carried to the window's thread.
' Written from the project's callers on top of System.Windows.Forms.
Imports System.ComponentModel

Namespace DevExpress.XtraWaitForm

    ''' <summary>A small borderless form with a caption, a description and a moving bar.</summary>
    Public Class WaitForm
        Inherits Form

        Protected ReadOnly CaptionLabel As New Label With {.Dock = DockStyle.Top, .Height = 26, .Font = New Font(SystemFonts.DefaultFont.FontFamily, 10, FontStyle.Bold), .TextAlign = ContentAlignment.MiddleLeft, .Text = "Espere por favor"}
        Protected ReadOnly DescriptionLabel As New Label With {.Dock = DockStyle.Top, .Height = 22, .TextAlign = ContentAlignment.MiddleLeft, .Text = "Cargando..."}
        Protected ReadOnly Bar As New ProgressBar With {.Dock = DockStyle.Bottom, .Height = 14, .Style = ProgressBarStyle.Marquee}

        Public Sub New()
            FormBorderStyle = FormBorderStyle.FixedSingle
            ControlBox = False
            ShowInTaskbar = False
            StartPosition = FormStartPosition.Manual
            ClientSize = New Size(300, 76)
            Padding = New Padding(10, 6, 10, 8)
            Controls.Add(Bar)
            Controls.Add(DescriptionLabel)
            Controls.Add(CaptionLabel)
        End Sub

        Public Overridable Sub SetCaption(caption As String)
            CaptionLabel.Text = caption
        End Sub

        Public Overridable Sub SetDescription(description As String)
            DescriptionLabel.Text = description
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraSplashScreen

    ''' <summary>Shows and closes a wait form of the type given, over the owner form.</summary>
    Public Class SplashScreenManager
        Inherits Component

        Public Property ClosingDelay As Integer
        Private ReadOnly owner As Form
        Private ReadOnly formType As Type
        Private waitForm As Form

        Public Sub New()
        End Sub

        Public Sub New(parentForm As Form, splashFormType As Type, useFadeIn As Boolean, useFadeOut As Boolean)
            owner = parentForm
            formType = splashFormType
        End Sub

        Public ReadOnly Property IsSplashFormVisible As Boolean
            Get
                Dim f = waitForm
                Return f IsNot Nothing AndAlso Not f.IsDisposed
            End Get
        End Property

        ''' <summary>Runs the action on the thread of the owner (or of the wait form).</summary>
        Private Sub OnUiThread(action As Action)
            Dim target As Control = If(waitForm IsNot Nothing AndAlso Not waitForm.IsDisposed AndAlso waitForm.IsHandleCreated, waitForm, Nothing)
            If target Is Nothing AndAlso owner IsNot Nothing AndAlso owner.IsHandleCreated Then target = owner
            If target Is Nothing AndAlso Application.OpenForms.Count > 0 AndAlso Application.OpenForms(0).IsHandleCreated Then target = Application.OpenForms(0)
            If target IsNot Nothing AndAlso target.InvokeRequired Then
                target.Invoke(action)
            Else
                action()
            End If
        End Sub

        Public Sub ShowWaitForm()
            OnUiThread(Sub()
                           If IsSplashFormVisible Then Return
                           Dim f As Form = Nothing
                           If formType IsNot Nothing AndAlso GetType(Form).IsAssignableFrom(formType) Then f = DirectCast(Activator.CreateInstance(formType), Form)
                           If f Is Nothing Then f = New XtraWaitForm.WaitForm()
                           f.TopMost = True
                           f.StartPosition = FormStartPosition.Manual
                           Dim area = If(owner IsNot Nothing AndAlso owner.Visible, owner.Bounds, Screen.PrimaryScreen.WorkingArea)
                           f.Location = New Point(area.Left + (area.Width - f.Width) \ 2, area.Top + (area.Height - f.Height) \ 2)
                           waitForm = f
                           f.Show()
                           f.Refresh()
                       End Sub)
        End Sub

        Public Sub SetWaitFormCaption(caption As String)
            OnUiThread(Sub()
                           Dim f = TryCast(waitForm, XtraWaitForm.WaitForm)
                           If f Is Nothing OrElse f.IsDisposed Then Return
                           f.SetCaption(caption)
                           f.Refresh()
                       End Sub)
        End Sub

        Public Sub SetWaitFormDescription(description As String)
            OnUiThread(Sub()
                           Dim f = TryCast(waitForm, XtraWaitForm.WaitForm)
                           If f Is Nothing OrElse f.IsDisposed Then Return
                           f.SetDescription(description)
                           f.Refresh()
                       End Sub)
        End Sub

        Public Sub CloseWaitForm()
            OnUiThread(Sub()
                           Dim f = waitForm
                           waitForm = Nothing
                           If f IsNot Nothing AndAlso Not f.IsDisposed Then
                               f.Close()
                               f.Dispose()
                           End If
                       End Sub)
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing AndAlso IsSplashFormVisible Then CloseWaitForm()
            MyBase.Dispose(disposing)
        End Sub
    End Class

End Namespace
