' Carries a dialog's validation outcome, error text and control to focus.
Imports System.Windows.Controls
Imports DevExpress.Xpf.Editors.Validation
Public Class DialogWindowValidationArgs
    Public isValid As Boolean = True
    Public ErrorContent As String
    Public SetFocusWhenInvalidSave As Control = Nothing
End Class
