' Extends the DevExpress chart control with one ChartTitle string property.
Imports System.Windows
Imports System.Windows.Controls
Imports DevExpress.Xpf.Charts
Imports DevExpress.Xpf.Core


Public Class ChartControl
    Inherits DevExpress.Xpf.Charts.ChartControl


    Public Property ChartTitle As String

End Class
