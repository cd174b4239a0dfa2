' Sets up the wages page. It tags the navigation page with SalarySS, so this view stands for the
' salary subsystem, and shows the localized Salary title. It applies the configured theme and
' background and styles the back button and title. Then it fills the tile bar from
' AccountingView.SystemsUIList.
Imports System.Windows
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Core.MvvmSample
Imports DevExpress.Xpf.Navigation
Imports DevExpress.Xpf.Ribbon
Imports System.Windows.Controls
Imports QuataVik.Accountant.BusinessObjects

Partial Public Class WagesView
    Inherits ModuleView

    Public Sub New()
        InitializeComponent()

        NavPage.SubSystem = SubSystemTypes.SalarySS

        PageTitle.Text = BusinessObjects.Resources.Resources.Salary

        Dim theme As New Theme(Settings.GetApplicationTheme())
        ThemeManager.SetTheme(Me, theme)

        btnBack.VerticalAlignment = Windows.VerticalAlignment.Center
        btnBack.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
        btnBack.Margin = New Thickness(10, 0, 0, 0)

        PageTitle.VerticalAlignment = Windows.VerticalAlignment.Center
        PageTitle.Margin = New Thickness(5, 0, 0, 0)
        PageTitle.FontSize = 24

        Background = Settings.GetBackgroundBrush()

        With TileView.TileBar
            ' SalarySS is the value that hides the Salary tile, whose command opens this wages
            ' view, so the page never links to itself.
            For Each item In AccountingView.SystemsUIList(SubSystemTypes.SalarySS)
                .Items.Add(item)
            Next
        End With
    End Sub

End Class
