' Code-behind for a view whose constructor only loads its XAML components.
Imports System.Windows.Controls
Public Class NavigatorView

    Public Sub New()
        InitializeComponent()
    End Sub

End Class
