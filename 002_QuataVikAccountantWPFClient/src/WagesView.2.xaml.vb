' Builds the wages module page, keyed to the salary subsystem. The navigation page and the tile
' lookup both use SalarySS, so changing one without the other would show tiles from a different
' subsystem than the page reports.
Imports System.Windows
Imports QuataVik.Accountant.BusinessObjects.Common
Imports DevExpress.Xpf.Navigation
Imports CoreUI = QuataVik.Core.UI
Imports BusinessObjects = QuataVik.Accountant.BusinessObjects

Public Partial Class WagesView
    Inherits DevExpress.Xpf.Core.MvvmSample.ModuleView

    Public Sub New()
        InitializeComponent()
        NavPage.SubSystem = SubSystemTypes.SalarySS
        PageTitle.Text = BusinessObjects.Resources.Resources.Salary
        DevExpress.Xpf.Core.ThemeManager.SetTheme(Me, New DevExpress.Xpf.Core.Theme(CoreUI.Settings.GetApplicationTheme(False)))
        btnBack.VerticalAlignment = VerticalAlignment.Center
        btnBack.HorizontalAlignment = HorizontalAlignment.Stretch
        btnBack.Margin = New Thickness(10, 0, 0, 0)
        PageTitle.VerticalAlignment = VerticalAlignment.Center
        PageTitle.Margin = New Thickness(5, 0, 0, 0)
        PageTitle.FontSize = 24
        ' Background comes from the same settings method the other module views call.
        Background = CoreUI.Settings.GetBackgroundBrush()
        With TileView.TileBar
            For Each item As TileBarItem In AccountingView.SystemsUIList(SubSystemTypes.SalarySS)
                .Items.Add(item)
            Next
        End With
    End Sub

End Class
