' Stand-in for AuditaNET's AuditaNET.Classes.CLS_SATProcess as part 002 uses it: the step and page
' that a SAT portal session driven through a WebBrowser has reached, shared by the screens.
Namespace AuditaNET.Classes
    Public Class CLS_SATProcess
        Public Enum SATStep
            INICIO
            _1
            _2
            _6
            _10
        End Enum

        Public Shared Property CurrentStep As SATStep = SATStep.INICIO
        Public Shared Property CurrentLink As String = ""
    End Class
End Namespace
