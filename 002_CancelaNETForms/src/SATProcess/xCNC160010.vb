Imports LORVAVEX.MINETRA.Satelites.CancelaNET.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.CancelaNET.Classes

Namespace SATProcess
    ''' <summary>
    ''' SAT portal sign-in with the company's e.firma (the FIEL kept in Aud_FielTemporal), through the
    ''' sign-in of CLS_SatWebBase. It closes once WebBrowserSAT has reached the portal, or with
    ''' ErrorMessage set when the sign-in fails or the SAT doesn't answer in time.
    ''' </summary>
    Public Class xCNC160010
        Inherits Form

        Public Const PortalPage As String = "https://portalcfdi.facturaelectronica.sat.gob.mx/"
        Private Const LoginPage As String = "https://cfdiau.sat.gob.mx/nidp/app/login?id=SATx509Custom&sid=0&option=credential&sid=0"

        ''' <summary>The attempt this is (1 to 3), shown in the caption.</summary>
        Public Property AttemptLogin As Integer
        Public Property ErrorMessage As String = String.Empty
        Public Property WebBrowserSAT As WebBrowser
        ''' <summary>Seconds the SAT has to complete the sign-in.</summary>
        Public Property TimeOutSeconds As Integer = 30

        Private WithEvents TimeOutTimer As New Timer
        Private Session As FielSession

        Public Sub New()
            Text = "Inicio de sesión SAT"
            ShowInTaskbar = False
            StartPosition = FormStartPosition.CenterScreen
        End Sub

        Private Sub xCNC160010_Shown(sender As Object, e As EventArgs) Handles Me.Shown
            Text = String.Format("Inicio de sesión SAT (intento {0})", AttemptLogin)
            TimeOutTimer.Interval = Math.Max(1, TimeOutSeconds) * 1000
            TimeOutTimer.Start()
            Try
                WebBrowserSAT = New WebBrowser With {.ScriptErrorsSuppressed = True, .Dock = DockStyle.Fill}
                Controls.Add(WebBrowserSAT)
                Session = New FielSession(WebBrowserSAT, Me)
                Session.StartProcess()
            Catch ex As Exception
                Finish(ex.Message)
            End Try
        End Sub

        Private Sub TimeOutTimer_Tick(sender As Object, e As EventArgs) Handles TimeOutTimer.Tick
            Finish("El SAT no respondió a tiempo.")
        End Sub

        ''' <summary>Ends the dialog; an empty message means the portal was reached.</summary>
        Private Sub Finish(message As String)
            TimeOutTimer.Stop()
            ErrorMessage = If(message, String.Empty)
            Close()
        End Sub

        ''' <summary>The e.firma sign-in of the SAT sessions, ending on the portal's main page.</summary>
        Private Class FielSession
            Inherits CLS_SatWebBase
            Private ReadOnly Owner As xCNC160010

            Public Sub New(browser As WebBrowser, owner As xCNC160010)
                MyBase.New(browser)
                Me.Owner = owner
            End Sub

            Public Overrides Sub StartProcess()
                FielConfig = New CLS_FielTemporal_BAL(ConnectionString).GetFielInfo
                If FielConfig Is Nothing Then Throw New Exception("No se tiene configurado la fiel")
                If Not DownloadCerKey(FielConfig) Then Throw New Exception("No se pudo obtener archivos de la fiel")
                HideWebBrowser.Navigate(LoginPage)
            End Sub

            Protected Overrides Sub SATWebBrowser_DocumentCompleted(sender As Object, e As WebBrowserDocumentCompletedEventArgs)
                Try
                    If HideWebBrowser.ReadyState <> WebBrowserReadyState.Complete OrElse HideWebBrowser.Document Is Nothing Then Exit Sub
                    If e.Url.AbsoluteUri.StartsWith("https://cfdiau.sat.gob.mx/nidp/app/login") AndAlso HideWebBrowser.Document.GetElementById("tokenuuid") IsNot Nothing Then
                        EFirmaLogin()
                    ElseIf e.Url.AbsoluteUri = PortalPage Then
                        Owner.Finish(String.Empty)
                    End If
                Catch ex As Exception
                    Owner.Finish(ex.Message)
                End Try
            End Sub
        End Class
    End Class
End Namespace
