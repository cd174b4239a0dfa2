' Sets up the administrative tools page. It tags the navigation page with the AdminTools subsystem
' and shows the localized title. It applies the configured theme and background and styles the
' back button and title. Then it fills the tile bar with links to the other subsystems through
' AccountingView.SystemsUIList.
Imports System.Windows
Imports QuataVik.Core
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Core.MvvmSample
Imports DevExpress.Xpf.Navigation
Imports System.Windows.Controls
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Core.UI

Partial Public Class AdminToolsView
    Inherits ModuleView

    Public Sub New()
        InitializeComponent()

        NavPage.SubSystem = SubSystemTypes.AdminTools

        PageTitle.Text = Core.Resources.AdministrativeTools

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
            ' Passing AdminTools drops the admin tile itself, so in emergency mode this page's
            ' tile bar ends up empty.
            For Each item In AccountingView.SystemsUIList(SubSystemTypes.AdminTools)
                .Items.Add(item)
            Next
        End With
    End Sub

End Class
