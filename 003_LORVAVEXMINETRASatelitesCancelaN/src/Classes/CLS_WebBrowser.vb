Namespace Classes
    Public MustInherit Class CLS_WebBrowser
        Protected HideWebBrowser As WebBrowser

        ''' <summary>
        ''' Shared by every instance. One session finishing also ends the waits of any other
        ''' instance.
        ''' </summary>
        Public Shared IsFinished As Boolean

        Public Delegate Sub ProgressEventHandler(ByVal sender As Object, ByVal e As CLS_WebBrowser.ProgressEventArgs)

        'Por si queremos avisar al cliente del estatus
        Public Event OnFinished As EventHandler
        'Por si queremos avisar al cliente del status de error
        Public Event OnError As EventHandler
        'Por si queremos avisar al cliente del status de progreso
        Public Event OnProgressChanged As ProgressEventHandler

        ''' <summary>
        ''' The emulation registry value is written before the WebBrowser is created, so the control
        ''' picks it up when it starts.
        ''' </summary>
        Public Sub New()
            'Enforce use defaults
            Me.WaitForFinish = True
            Me.ErrorMessage = String.Empty
            Call ConfigureIEBrowserEmulator()
            HideWebBrowser = New WebBrowser
            HideWebBrowser.ScriptErrorsSuppressed = True
            AddHandler HideWebBrowser.DocumentCompleted, AddressOf SATWebBrowser_DocumentCompleted

        End Sub

        Public Sub New(ByVal webBrowser As WebBrowser)
            'Enforce use defaults
            Me.WaitForFinish = True
            Me.ErrorMessage = String.Empty
            Call ConfigureIEBrowserEmulator()
            ' The caller's browser is adopted. ProcessFinished disposes it too.
            HideWebBrowser = webBrowser
            HideWebBrowser.ScriptErrorsSuppressed = True
            AddHandler HideWebBrowser.DocumentCompleted, AddressOf SATWebBrowser_DocumentCompleted
        End Sub

        Protected MustOverride Sub SATWebBrowser_DocumentCompleted(sender As Object, e As WebBrowserDocumentCompletedEventArgs)

        Protected Overridable Sub ProcessFinished()
            CLS_WebBrowser.IsFinished = True
            RaiseEvent OnFinished(Me, New EventArgs)
            ' After this the browser can no longer be used by this instance.
            Me.HideWebBrowser.Dispose()

        End Sub

        Protected Overridable Sub ProcessError(ByVal [Error] As String)
            Me.ErrorMessage = [Error]
            ' The sender is this session, whose ErrorMessage holds the text.
            RaiseEvent OnError(Me, New EventArgs)

            Call ProcessFinished()
        End Sub

        Protected Overridable Sub ProgressChanged(ByVal caption As String, ByVal description As String)
            RaiseEvent OnProgressChanged(Me, New CLS_WebBrowser.ProgressEventArgs With {.Caption = caption, .Description = description})
        End Sub

        Public Property ErrorMessage As String
        Public Property WaitForFinish As Boolean

#Region "Wait Methods"
        ''' <summary>
        ''' Has no time limit. DoEvents keeps the UI responsive but runs other event handlers inside
        ''' this loop.
        ''' </summary>
        Protected Sub WaitToComplete()
            While IsFinished = False
                Application.DoEvents()
            End While
        End Sub

        Protected Sub WaitToComplete(ByVal minutes As Integer)
            Dim Date1 As DateTime = DateTime.Now.AddMinutes(minutes)

            While Not IsFinished AndAlso DateTime.Now < Date1
                Application.DoEvents()
            End While
        End Sub

        Protected Sub Wait(ByVal Seconds As Integer)
            Dim Date1 As DateTime = DateTime.Now.AddSeconds(Seconds)

            While DateTime.Now < Date1
                Application.DoEvents()
            End While
        End Sub

        Protected Sub WaitForLoad(ByVal element As HtmlElement, ByVal SecondsTimeOut As Integer)
            Dim Date1 As DateTime = DateTime.Now.AddSeconds(SecondsTimeOut)

            ' element must not be Nothing. The wait ends when it has at least one child or time
            ' runs out.
            While element.Children.Count = 0 AndAlso DateTime.Now < Date1
                Application.DoEvents()
            End While
        End Sub

        Protected Sub WaitForLoad(ElementId As String, ByVal SecondsTimeOut As Integer)
            Dim Date1 As DateTime = DateTime.Now.AddSeconds(SecondsTimeOut)

            While HideWebBrowser?.Document?.GetElementById(ElementId) Is Nothing AndAlso DateTime.Now < Date1
                Application.DoEvents()
            End While
        End Sub

        Protected Sub WaitForLoadChildren(ElementId As String, ByVal SecondsTimeOut As Integer)
            Dim Date1 As DateTime = DateTime.Now.AddSeconds(SecondsTimeOut)

            ' A missing browser, document or element counts as zero children, so the loop keeps
            ' waiting instead of throwing.
            While If(HideWebBrowser?.Document?.GetElementById(ElementId)?.Children?.Count, 0) = 0 AndAlso DateTime.Now < Date1
                Application.DoEvents()
            End While
        End Sub
#End Region

        ''' <summary>
        ''' Writes under HKCU, so no administrator rights are needed. The setting applies to every
        ''' WebBrowser in a process with this exe name.
        ''' </summary>
        Private Sub ConfigureIEBrowserEmulator()

            'http://msdn.microsoft.com/en-us/library/ee330730(v=vs.85).aspx#browser_emulation
            'http://stackoverflow.com/questions/32445601/webpage-not-rendered-correctly-by-webbrowser-control

            'IE11: rule of 11001 as REG_DWORD.
            'IE10 standard mode: rule of 10001 as REG_DWORD.
            'IE10 quirks mode: rule of 10000 as REG_DWORD.
            'IE9 standard mode: rule of 9999 as REG_DWORD.
            'IE9 quirks mode: rule of 9000 as REG_DWORD.
            'IE8 standard mode: rule of 8888 as REG_DWORD.
            'IE8 quirks mode: rule of 8000 as REG_DWORD.
            'IE7 standard mode: rule of 7000 as REG_DWORD.

            Dim BrowserKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser

            BrowserKey = BrowserKey.OpenSubKey("SOFTWARE\Microsoft\Internet Explorer\Main\FeatureControl\FEATURE_BROWSER_EMULATION", True)

            If BrowserKey Is Nothing Then 'Key don't exist?
                BrowserKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("SOFTWARE\Microsoft\Internet Explorer\Main\FeatureControl\FEATURE_BROWSER_EMULATION")
            End If

            ' The key is the running process name plus ".exe". A different host exe gets its own
            ' entry.
            BrowserKey.SetValue(Process.GetCurrentProcess().ProcessName & ".exe", "11001", Microsoft.Win32.RegistryValueKind.DWord)
            BrowserKey.Close()

        End Sub

        Public Class ProgressEventArgs
            Inherits EventArgs

            Public Property Caption As String
            Public Property Description As String
        End Class
    End Class
End Namespace
