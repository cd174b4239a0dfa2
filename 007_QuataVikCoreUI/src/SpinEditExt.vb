' A spin editor whose only addition is that Enter moves keyboard focus to the next control in tab
' order.
Imports DevExpress.Xpf.Editors
Imports System.Windows
Imports System.Windows.Input

Public Class SpinEditExt
    Inherits SpinEdit

    Public Sub New()
        MyBase.New()
    End Sub


    Private Sub PopupCalcEditExt_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
        If e.Key = Key.Enter OrElse e.Key = Key.Return Then
            Me.MoveFocus(New System.Windows.Input.TraversalRequest(FocusNavigationDirection.Next))
        End If
    End Sub


End Class
