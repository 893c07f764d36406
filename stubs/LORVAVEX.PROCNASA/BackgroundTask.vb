' Stand-in for the maker's PROCNASA background tasks: a worker thread that reports its steps to the
' screen through GralCallBack, raised on the thread that created the callback.
Imports System.Threading

Namespace LORVAVEX.PROCNASA.BackgroundTask
    Public Class CLS_BackgroundResponseInfo
        Public Property StepCustom As String
        Public Property Obj As Object
        Public Property StrValue As String
        Public Property IntValue As Integer
        Public Property MssgGral As String
        Public Property MssgError As String
        Public Property MssgDet As String
        Public Property TableValue As DataTable
    End Class

    Public Class CLS_BackgroundResponse
        Inherits EventArgs
        Public Property Response As CLS_BackgroundResponseInfo
    End Class

    Public Class CLS_BackgroundCallBack
        Public Event GralCallBack(sender As Object, e As CLS_BackgroundResponse)
        Public Property ThreadToRun As Thread
        Public ReadOnly Property CancellationPending As Boolean
        Private ReadOnly Context As SynchronizationContext = SynchronizationContext.Current
        Private ReadOnly Creator As Thread = Thread.CurrentThread

        ''' <summary>Raises GralCallBack on the creating thread, through its synchronization context when called from another.</summary>
        Public Sub FireEvent(info As CLS_BackgroundResponseInfo)
            Dim e As New CLS_BackgroundResponse With {.Response = info}
            If Context Is Nothing OrElse Thread.CurrentThread Is Creator Then
                RaiseEvent GralCallBack(Me, e)
            Else
                Context.Send(Sub(state) RaiseEvent GralCallBack(Me, e), Nothing)
            End If
        End Sub

        Public Sub RunMethod(thread As Thread)
            _CancellationPending = False
            ThreadToRun = thread
            thread.Start()
        End Sub

        Public Sub CancelTask()
            _CancellationPending = True
        End Sub
    End Class
End Namespace
