' Adds Enter-to-next-field navigation to the standard WPF ComboBox, matching the DevExpress
' editors in this library.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class ComboBoxExt
    Inherits ComboBox

    ' Переместить фокус по Enter
    Private Sub PopupCalcEditExt_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
        If e.Key = Key.Enter Then
            Me.MoveFocus(New TraversalRequest(FocusNavigationDirection.[Next]))
        End If
    End Sub
End Class
