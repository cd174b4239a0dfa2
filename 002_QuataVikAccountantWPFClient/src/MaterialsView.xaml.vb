' Sets up the materials module page in its constructor. It binds the navigation page to the
' materials subsystem and takes the title from a shared resource. It then applies the application
' theme and header layout, and fills the tile bar from the per-subsystem tile list held on
' AccountingView.
Imports System.Windows
Imports QuataVik.Accountant.BusinessObjects.Common
Imports DevExpress.Xpf.Navigation
Imports Core = QuataVik.Core
Imports CoreUI = QuataVik.Core.UI

Public Partial Class MaterialsView
       Inherits DevExpress.Xpf.Core.MvvmSample.ModuleView

       Public Sub New()
           InitializeComponent()
           ' Every named control touched from here on is created by InitializeComponent, so these
           ' assignments must stay after that call.
           MaterialsPage.SubSystem = SubSystemTypes.MaterialsSS
           MaterialsPageTitle.Text = Core.Resources.Storage
           DevExpress.Xpf.Core.ThemeManager.SetTheme(Me, New DevExpress.Xpf.Core.Theme(CoreUI.Settings.GetApplicationTheme(False)))
           btnBack.VerticalAlignment = VerticalAlignment.Center
           btnBack.HorizontalAlignment = HorizontalAlignment.Stretch
           btnBack.Margin = New Thickness(10, 0, 0, 0)
           MaterialsPageTitle.VerticalAlignment = VerticalAlignment.Center
           MaterialsPageTitle.Margin = New Thickness(5, 0, 0, 0)
           MaterialsPageTitle.FontSize = 24
           Background = CoreUI.Settings.GetBackgroundBrush()
           With TileView.TileBar
               For Each item As TileBarItem In AccountingView.SystemsUIList(SubSystemTypes.MaterialsSS)
                   .Items.Add(item)
               Next
           End With
       End Sub
   End Class
