' Adds Enter-to-next-field navigation to the DevExpress CheckEdit, letting keyboard users move
' through a form without Tab.
Imports System.Windows
Imports System.Windows.Input
Imports DevExpress.Xpf.Editors

Public Class CheckEditExt
    Inherits CheckEdit

    Private Sub CheckEditExt_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
        If e.Key = Key.Enter Then
            CType(sender, UIElement).MoveFocus(New TraversalRequest(FocusNavigationDirection.[Next]))
        End If
    End Sub
End Class
