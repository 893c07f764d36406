' Stand-in for the maker's PROCNASA background tasks: a worker thread that reports its steps to the
' screen through GralCallBack.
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

        Public Sub FireEvent(info As CLS_BackgroundResponseInfo)
            RaiseEvent GralCallBack(Me, New CLS_BackgroundResponse With {.Response = info})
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
