' Sets up the bank module page. It tags the navigation page with BankSS and shows the localized
' Bank title. It applies the configured theme and background and styles the back button and title.
' Then it loads the tile bar with links to the other subsystems from AccountingView.SystemsUIList.
Imports System.Windows
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.Common
Imports DevExpress.Xpf.Core.MvvmSample
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Navigation
Imports System.Windows.Controls
Imports QuataVik.Core.UI

Partial Public Class BankView
    Inherits ModuleView

    Public Sub New()
        InitializeComponent()

        BankPage.SubSystem = SubSystemTypes.BankSS

        BankPageTitle.Text = Core.Resources.Bank

        Dim theme As New Theme(Settings.GetApplicationTheme())
        ThemeManager.SetTheme(Me, theme)

        btnBack.VerticalAlignment = Windows.VerticalAlignment.Center
        btnBack.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
        btnBack.Margin = New Thickness(10, 0, 0, 0)
        BankPageTitle.VerticalAlignment = Windows.VerticalAlignment.Center
        BankPageTitle.Margin = New Thickness(5, 0, 0, 0)
        BankPageTitle.FontSize = 24
        Background = Settings.GetBackgroundBrush()
        With TileView.TileBar
            ' Passing BankSS leaves out the Bank tile. Other subsystem tiles appear only where
            ' CanAccessDB grants access and emergency mode is off.
            For Each item In AccountingView.SystemsUIList(SubSystemTypes.BankSS)
                .Items.Add(item)
            Next
        End With

    End Sub


End Class
