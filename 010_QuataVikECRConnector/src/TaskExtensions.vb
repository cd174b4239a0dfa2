' Extension methods that let a caller stop waiting for a task once a cancellation token fires,
' while the task itself keeps running; each overload races the task against a completion source
' that the token cancels.
Imports System.Runtime.CompilerServices
Imports System.Threading

<HideModuleName()>
Public Module TaskExtensions
    <Extension()>
    Public Async Function HandleCancellation(Of TResult)(ByVal asyncTask As Task(Of TResult), ByVal cancellationToken As CancellationToken) As Task(Of TResult)
        Dim tcs = New TaskCompletionSource(Of TResult)()

        ' The False argument keeps the cancel callback off the captured synchronization context.
        Using cancellationToken.Register(Function() tcs.TrySetCanceled(), False)
            Dim cancelTask = tcs.Task
            Dim firstTask = Await Task.WhenAny(asyncTask, cancelTask)
            If (firstTask.Equals(cancelTask)) Then
                ' When cancellation wins, this continuation reads the abandoned task's Exception
                ' only if it later faults, so that fault is observed.
                Task.Run(Function() asyncTask.ContinueWith(Function() asyncTask.Exception, TaskContinuationOptions.NotOnRanToCompletion Or TaskContinuationOptions.NotOnCanceled Or TaskContinuationOptions.ExecuteSynchronously))
            End If
            ' Throws TaskCanceledException when cancellation won; otherwise returns the task's own
            ' result or rethrows its exception.
            Return Await firstTask
        End Using
    End Function

    <Extension()>
    Public Async Function HandleCancellation(Of TResult)(ByVal asyncTask As Task, ByVal cancellationToken As CancellationToken) As Task
        ' TResult only types the completion source here.
        Dim tcs = New TaskCompletionSource(Of TResult)()

        Using cancellationToken.Register(Function() tcs.TrySetCanceled(), False)
            Dim cancelTask = tcs.Task
            Dim firstTask = Await Task.WhenAny(asyncTask, cancelTask)
            If (firstTask.Equals(cancelTask)) Then
                Task.Run(Function() asyncTask.ContinueWith(Function() asyncTask.Exception, TaskContinuationOptions.NotOnRanToCompletion Or TaskContinuationOptions.NotOnCanceled Or TaskContinuationOptions.ExecuteSynchronously))
            End If
            Await firstTask
        End Using
    End Function
End Module
