' Builds the accounting module page and supplies the tile-bar builder that every module view here
' shares. The constructor tags the navigation page with the accountant subsystem and sets the
' localized title. It then applies the theme and background from Settings, lays out the back
' button and title, and fills the tile bar from SystemsUIList. SystemsUIList is Shared, and the
' other module views call it with their own subsystem, so each page links to the other reachable
' subsystems but never to itself. CreateSysItem turns each caption and command into a tile.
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

Partial Public Class AccountingView
    Inherits ModuleView

    Public Sub New()
        InitializeComponent()

        AccountingPage.SubSystem = SubSystemTypes.AccountantSS

        AccPageTitle.Text = BusinessObjects.Resources.Resources.Accounting

        ' The theme is set on this view only, using the name Settings reports, so the whole page
        ' follows the application-wide theme choice.
        Dim theme As New Theme(Settings.GetApplicationTheme())
        ThemeManager.SetTheme(Me, theme)

        btnBack.VerticalAlignment = Windows.VerticalAlignment.Center
        btnBack.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
        btnBack.Margin = New Thickness(10, 0, 0, 0)
        AccPageTitle.VerticalAlignment = Windows.VerticalAlignment.Center
        AccPageTitle.Margin = New Thickness(5, 0, 0, 0)
        AccPageTitle.FontSize = 24
        Background = Settings.GetBackgroundBrush()
        With TileView.TileBar
            ' Passing AccountantSS makes SystemsUIList skip the Accounting tile, since the user is
            ' already on that page.
            For Each item In SystemsUIList(SubSystemTypes.AccountantSS)
                .Items.Add(item)
            Next
        End With

    End Sub

    ''' <summary>
    ''' Returns tiles in a fixed order: Accounting, Storage, Short life items, Salary, Fixed assets,
    ''' Bank, then Admin tools. A subsystem tile is added only when it is not CurrentSystem and
    ''' BOS.CS.CanAccessDB allows it. For example, with CurrentSystem = BankSS and access only to
    ''' AccountantSS and BankSS, and no admin rights, the result is one Accounting tile.
    ''' </summary>
    Public Shared Function SystemsUIList(ByVal CurrentSystem As SubSystemTypes) As List(Of TileBarItem)
        Dim items As New List(Of TileBarItem)
        ' In emergency mode every subsystem tile is skipped, so the list can hold at most the
        ' admin tile.
        If Not BOS.EmergencyMode Then
            If CurrentSystem <> SubSystemTypes.AccountantSS AndAlso BOS.CS.CanAccessDB(SubSystemTypes.AccountantSS) Then
                items.Add(CreateSysItem(BusinessObjects.Resources.Resources.Accounting, NavigationMain.ShowAccountingViewCommand))
            End If
            If CurrentSystem <> SubSystemTypes.MaterialsSS AndAlso BOS.CS.CanAccessDB(SubSystemTypes.MaterialsSS) Then
                items.Add(CreateSysItem(Core.Resources.Storage, NavigationMain.ShowMaterialsViewCommand))
            End If
            If CurrentSystem <> SubSystemTypes.ShortLifeItemsSS AndAlso BOS.CS.CanAccessDB(SubSystemTypes.ShortLifeItemsSS) Then
                items.Add(CreateSysItem(BusinessObjects.Resources.Resources.ShortLifeItems, NavigationMain.ShowShortLifeItemsViewCommand))
            End If
            If CurrentSystem <> SubSystemTypes.SalarySS AndAlso BOS.CS.CanAccessDB(SubSystemTypes.SalarySS) Then
                items.Add(CreateSysItem(BusinessObjects.Resources.Resources.Salary, NavigationMain.ShowWagesViewCommand))
            End If
            If CurrentSystem <> SubSystemTypes.FixedAssetsSS AndAlso BOS.CS.CanAccessDB(SubSystemTypes.FixedAssetsSS) Then
                items.Add(CreateSysItem(BusinessObjects.Resources.Resources.FixedAssets, NavigationMain.ShowFixedAssetsViewCommand))
            End If

            If CurrentSystem <> SubSystemTypes.BankSS AndAlso BOS.CS.CanAccessDB(SubSystemTypes.BankSS) Then
                items.Add(CreateSysItem(Core.Resources.Bank, NavigationMain.ShowBankViewCommand))
            End If
        End If

        ' This check sits outside the emergency-mode block, so admins still get the Admin tools
        ' tile in emergency mode unless they are already on that page.
        If CurrentSystem <> SubSystemTypes.AdminTools AndAlso BOS.IsAdmin Then
            items.Add(CreateSysItem(Core.Resources.AdministrativeTools, NavigationMain.ShowAdminToolsViewCommand))
        End If
        Return items
    End Function
    ''' <summary>
    ''' None of the calls shown pass Image, so they all take the text branch. With an image, the
    ''' tile itself carries the command and the caption becomes its tooltip.
    ''' </summary>
    Private Shared Function CreateSysItem(ByVal Systemname As String, ByVal cmd As Windows.Input.ICommand, Optional ByVal Image As String = "") As TileBarItem
        Dim ss As New TileBarItem
        If Not String.IsNullOrWhiteSpace(Image) Then
            Dim img As New Image
            img.Source = Settings.GetImage(Image)
            ss.Content = img
            ss.Command = cmd
            ss.ToolTip = Systemname
            ss.FontSize = 12
        Else

            Dim ht As New Documents.Hyperlink
            Dim run As New Documents.Run(Systemname)
            ht.Inlines.Add(run)
            ss.Content = ht
            ' In the text branch the command is bound to the hyperlink rather than the tile, so
            ' the click on the link text runs it.
            ht.Command = cmd
            ht.Foreground = Windows.Media.Brushes.Black
            ' Clearing TextDecorations removes the hyperlink's default underline, and the black
            ' foreground overrides its link colour.
            ht.TextDecorations = Nothing
            ss.Margin = New Thickness(5)
            ss.FontSize = 14

            ss.FontWeight = Windows.FontWeights.Normal
            ss.VerticalAlignment = Windows.VerticalAlignment.Center
        End If
        Return ss
    End Function
End Class
