' Sets up the fixed assets module page. It marks the navigation page as FixedAssetsSS and shows
' the localized title. It applies the theme and background from Settings and aligns the back
' button and title. Then it fills the tile bar with links to the other subsystems built by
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

Partial Public Class FixedAssetsView
    Inherits ModuleView

    Public Sub New()
        InitializeComponent()

        NavPage.SubSystem = SubSystemTypes.FixedAssetsSS

        PageTitle.Text = BusinessObjects.Resources.Resources.FixedAssets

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
            ' FixedAssetsSS makes SystemsUIList omit the Fixed assets tile. The admin tile is
            ' still added for admins.
            For Each item In AccountingView.SystemsUIList(SubSystemTypes.FixedAssetsSS)
                .Items.Add(item)
            Next
        End With

    End Sub

End Class
