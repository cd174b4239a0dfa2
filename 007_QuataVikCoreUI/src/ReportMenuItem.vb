''' <summary>
''' Wraps a ContextMenuFunction so that the delegate Invoker returns calls it with the row argument
''' and hands any thrown exception to the hosting environment's ErrorHandler instead of letting it
''' propagate.
''' </summary>
Class ReportMenuItem
    Dim FuncRef As ContextMenuFunction
    Sub New(Func As ContextMenuFunction)
        FuncRef = Func
    End Sub

    Private Sub InvokeWraper(RowInfo As Object)
        Try
            FuncRef.Invoke(RowInfo)
        Catch ex As Exception
            Settings.HostingEnvironment().ErrorHandler(ex)
        End Try
    End Sub

    Public Function Invoker() As ContextMenuFunction
        Return New ContextMenuFunction(AddressOf InvokeWraper)
    End Function
End Class
