' Builds the accountant client's start screen as a grid of tiles. The constructor binds the module
' tiles to navigation commands and applies font, theme, colour and icons. The Initialized handler
' then shows or hides each tile by database access, admin rights and emergency mode, and fills in
' headers and tool tips. While doing so it tracks whether the count of visible module tiles is odd
' and passes that to SetTileSize, whose per-instance static flag lets only the first sized tile
' turn wide and carry a group header. The quick-start tiles open data views through click handlers
' that follow one pattern: check the connection and active transaction, check access, then show
' the view or an access-denied message.
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Accountant.WPFClient.Reports
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Core
Imports DevExpress.Xpf.Core.MvvmSample
Imports DevExpress.Xpf.LayoutControl
Imports System.Windows.Media
Imports CoreResources = QuataVik.Core.Resources
Imports AccountantResources = QuataVik.Accountant.BusinessObjects.Resources.Resources

Public Class MainView
    Inherits ModuleView

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Module tiles navigate through shared commands instead of Click handlers. The b2b tile
        ' gets no command here, and the quick-start tiles are handled by the Click methods further
        ' down.
        tileAccountingSS.Command = NavigationMain.ShowAccountingViewCommand
        tileBankSS.Command = NavigationMain.ShowBankViewCommand
        tileMaterialSS.Command = NavigationMain.ShowMaterialsViewCommand
        tileFixedAssetsSS.Command = NavigationMain.ShowFixedAssetsViewCommand
        tileShortLifeItemsSS.Command = NavigationMain.ShowShortLifeItemsViewCommand
        tileWagesSS.Command = NavigationMain.ShowWagesViewCommand
        tileAdminToolsSS.Command = NavigationMain.ShowAdminToolsViewCommand
        tileWagesAssistant.Command = NavigationMain.ShowWagesAssistantCommand
        ' Font size, font family and theme are read from Settings so the view follows the
        ' configured appearance. The theme is applied only to this view, through
        ' ThemeManager.SetTheme on Me.
        FontSize = Settings.GetFontSize(False)
        FontFamily = New FontFamily(Settings.GetFontFamily(False))
        DevExpress.Xpf.Core.ThemeManager.SetTheme(Me, New DevExpress.Xpf.Core.Theme(Settings.GetApplicationTheme(False)))
        Dim ccomb As SolidColorBrush
        ' The colour string is parsed once, and one brush instance is shared by all the listed
        ' tiles; the null check guards against the cast yielding Nothing. tileWagesAssistant is
        ' left out here and gets its own dark foreground in the Initialized handler instead.
        ccomb = CType(New BrushConverter().ConvertFrom("#3a75b1"), SolidColorBrush)
        If Not IsNothing(ccomb) Then
            tileAccountingSS.Background = ccomb
            tileBankSS.Background = ccomb
            tileMaterialSS.Background = ccomb
            tileFixedAssetsSS.Background = ccomb
            tileShortLifeItemsSS.Background = ccomb
            tileWagesSS.Background = ccomb
            tileb2bSS.Background = ccomb
            tileAdminToolsSS.Background = ccomb
            tileCompany.Background = ccomb
            tileBankAccounts.Background = ccomb
            tileChartOfAcc.Background = ccomb
            tileAccBalance.Background = ccomb
            tilePartners.Background = ccomb
            tilePartBalance.Background = ccomb
            tileServices.Background = ccomb
            tileMaterials.Background = ccomb
        End If

        ' By file name, module tiles get 128-pixel icons (100 for admin tools) and quick-start
        ' tiles get 32-pixel ones. Each icon is resolved through Settings.GetImage with the same
        ' two extra arguments.
        ImageAccountingSS.Source = Settings.GetImage("Tiles/abacus_128.png", False, "")
        ImageMaterialSS.Source = Settings.GetImage("Tiles/availability_128.png", False, "")
        ImageShortLifeItemsSS.Source = Settings.GetImage("Tiles/office_128.png", False, "")
        ImageWageSS.Source = Settings.GetImage("Tiles/loan_128.png", False, "")
        ImageFixedAssetSS.Source = Settings.GetImage("Tiles/bulldozer_128.png", False, "")
        ImageBankSS.Source = Settings.GetImage("Tiles/bank_128.png", False, "")
        ImageB2BSS.Source = Settings.GetImage("Tiles/b2b_128.png", False, "")
        ImageAdministrativeToolsSS.Source = Settings.GetImage("Tiles/webmaster_100.png", False, "")
        ImageCompany.Source = Settings.GetImage("Tiles/options_32.png", False, "")
        ImageBankAccounts.Source = Settings.GetImage("Tiles/bank_32.png", False, "")
        ImageChartOfAcc.Source = Settings.GetImage("Tiles/ChartOfAcc_32.png", False, "")
        ImageAccBalance.Source = Settings.GetImage("Tiles/ChartOfAcc_Edit_32.png", False, "")
        ImagePartners.Source = Settings.GetImage("Tiles/Partners_32.png", False, "")
        ImagePartBalance.Source = Settings.GetImage("Tiles/Partners_Edit_32.png", False, "")
        ImageServices.Source = Settings.GetImage("Tiles/services_32.png", False, "")
        ImageMaterials.Source = Settings.GetImage("Tiles/Materials_32.png", False, "")
        ImageWagesAssistant.Source = Settings.GetImage("Tiles/wizard_32.png", False, "")
        ' The view background comes from Settings and is independent of the tile colour set above.
        Background = Settings.GetBackgroundBrush()
    End Sub

    ''' <summary>
    ''' Decides which tiles appear and how they are labelled. All of its work sits inside one Try,
    ''' so an exception part-way through leaves the remaining tiles in their earlier state and is
    ''' passed to Settings.ErrorHandler.
    ''' </summary>
    Private Sub MainView_Initialized(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Initialized
        ' This flag is always True and never changes, so each Xor with it simply flips
        ' atLeastOneTileIsVisible. Despite that name, the result ends True only when an odd number
        ' of module tiles is visible. Example: with accounting, bank and storage visible, the
        ' value goes False, True, False, True, so the count is odd.
        Dim gotAccessToAnyModule As Boolean = True
        Try
            Dim atLeastOneTileIsVisible As Boolean = False
            ' The connection is checked before any of the CanAccessDB queries below run.
            Settings.CheckConnectionState()
            tileAccountingSS.Header = AccountantResources.Accounting
            ' A module tile is shown only outside emergency mode and when CanAccessDB grants its
            ' database, and each shown tile flips the parity flag. The same test repeats for bank,
            ' storage, wages, fixed assets and short-life items.
            If Not Main.BOS.EmergencyMode AndAlso Main.BOS.CS.CanAccessDB(ASDB.ЛВ_ХАЗ) Then
                tileAccountingSS.Visibility = Windows.Visibility.Visible
                atLeastOneTileIsVisible = atLeastOneTileIsVisible Xor gotAccessToAnyModule
            Else
                tileAccountingSS.Visibility = Windows.Visibility.Collapsed
            End If
            If Not Main.BOS.EmergencyMode AndAlso Main.BOS.CS.CanAccessDB(ASDB.Банка) Then
                tileBankSS.Visibility = Windows.Visibility.Visible
                atLeastOneTileIsVisible = atLeastOneTileIsVisible Xor gotAccessToAnyModule
            Else
                tileBankSS.Visibility = Windows.Visibility.Collapsed
            End If
            tileBankSS.Header = CoreResources.Bank
            If Not Main.BOS.EmergencyMode AndAlso Main.BOS.CS.CanAccessDB(ASDB.Склад) Then
                tileMaterialSS.Visibility = Windows.Visibility.Visible
                atLeastOneTileIsVisible = atLeastOneTileIsVisible Xor gotAccessToAnyModule
            Else
                tileMaterialSS.Visibility = Windows.Visibility.Collapsed
            End If
            tileMaterialSS.Header = CoreResources.Storage
            If Not Main.BOS.EmergencyMode AndAlso Main.BOS.CS.CanAccessDB(ASDB.Заплати) Then
                tileWagesSS.Visibility = Windows.Visibility.Visible
                atLeastOneTileIsVisible = atLeastOneTileIsVisible Xor gotAccessToAnyModule
            Else
                tileWagesSS.Visibility = Windows.Visibility.Collapsed
            End If
            tileWagesSS.Header = AccountantResources.Salary
            If Not Main.BOS.EmergencyMode AndAlso Main.BOS.CS.CanAccessDB(ASDB.ДМА) Then
                tileFixedAssetsSS.Visibility = Windows.Visibility.Visible
                atLeastOneTileIsVisible = atLeastOneTileIsVisible Xor gotAccessToAnyModule
            Else
                tileFixedAssetsSS.Visibility = Windows.Visibility.Collapsed
            End If
            tileFixedAssetsSS.Header = AccountantResources.FixedAssets
            If Not Main.BOS.EmergencyMode AndAlso Main.BOS.CS.CanAccessDB(ASDB.МБП) Then
                tileShortLifeItemsSS.Visibility = Windows.Visibility.Visible
                atLeastOneTileIsVisible = atLeastOneTileIsVisible Xor gotAccessToAnyModule
            Else
                tileShortLifeItemsSS.Visibility = Windows.Visibility.Collapsed
            End If
            tileShortLifeItemsSS.Header = AccountantResources.ShortLifeItems
            tileb2bSS.Header = CoreResources.b2bSystem
            ' The b2b tile is collapsed in every case, so it never counts toward the parity and is
            ' never passed to SetTileSize.
            tileb2bSS.Visibility = Windows.Visibility.Collapsed
            ' Admin tools depend only on IsAdmin, not on emergency mode or database access, yet
            ' they still flip the parity like the module tiles.
            If Main.BOS.IsAdmin Then
                Me.tileAdminToolsSS.Visibility = Windows.Visibility.Visible
                atLeastOneTileIsVisible = atLeastOneTileIsVisible Xor gotAccessToAnyModule
            Else
                Me.tileAdminToolsSS.Visibility = Windows.Visibility.Collapsed
            End If
            ' Every tile, the quick-start ones included, shares the same header template from this
            ' view's resources; the lookup is repeated for each assignment.
            Me.tileAdminToolsSS.HeaderTemplate = Me.Resources("TileHeaderTemplate")
            tileAccountingSS.HeaderTemplate = Me.Resources("TileHeaderTemplate")
            tileFixedAssetsSS.HeaderTemplate = Me.Resources("TileHeaderTemplate")
            tileMaterialSS.HeaderTemplate = Me.Resources("TileHeaderTemplate")
            tileShortLifeItemsSS.HeaderTemplate = Me.Resources("TileHeaderTemplate")
            tileBankSS.HeaderTemplate = Me.Resources("TileHeaderTemplate")
            tileb2bSS.HeaderTemplate = Me.Resources("TileHeaderTemplate")
            tileWagesSS.HeaderTemplate = Me.Resources("TileHeaderTemplate")
            tileCompany.HeaderTemplate = Me.Resources("TileHeaderTemplate")
            tileBankAccounts.HeaderTemplate = Me.Resources("TileHeaderTemplate")
            tileChartOfAcc.HeaderTemplate = Me.Resources("TileHeaderTemplate")
            tileAccBalance.HeaderTemplate = Me.Resources("TileHeaderTemplate")
            tilePartners.HeaderTemplate = Me.Resources("TileHeaderTemplate")
            tilePartBalance.HeaderTemplate = Me.Resources("TileHeaderTemplate")
            tileServices.HeaderTemplate = Me.Resources("TileHeaderTemplate")
            tileMaterials.HeaderTemplate = Me.Resources("TileHeaderTemplate")
            tileWagesAssistant.HeaderTemplate = Me.Resources("TileHeaderTemplate")
            ' Only the wages assistant gets a dark foreground and medium weight, which pairs with
            ' it being left out of the blue background in the constructor.
            tileWagesAssistant.Foreground = CType(New BrushConverter().ConvertFrom("#313131"), SolidColorBrush)
            tileWagesAssistant.FontWeight = Windows.FontWeights.Medium

            Me.tileAdminToolsSS.Header = CoreResources.AdministrativeTools
            Me.tileAdminToolsSS.ToolTip = CoreResources.AdministrativeTools
            tileAccountingSS.ToolTip = AccountantResources.Accounting
            tileBankSS.ToolTip = CoreResources.Bank
            tileb2bSS.ToolTip = CoreResources.b2bSystem
            tileMaterialSS.ToolTip = CoreResources.Storage
            tileWagesSS.ToolTip = AccountantResources.Salary
            tileFixedAssetsSS.ToolTip = AccountantResources.FixedAssets
            tileShortLifeItemsSS.ToolTip = AccountantResources.ShortLifeItems
            ' Only visible tiles are sized, and always in this fixed order. Because SetTileSize
            ' acts specially on its first call only, the first visible tile in this order
            ' (accounting, if shown) is the one that may turn wide and that gets the program-name
            ' group header.
            If tileAccountingSS.Visibility = Windows.Visibility.Visible Then SetTileSize(atLeastOneTileIsVisible, tileAccountingSS)
            If tileMaterialSS.Visibility = Windows.Visibility.Visible Then SetTileSize(atLeastOneTileIsVisible, tileMaterialSS)
            If tileShortLifeItemsSS.Visibility = Windows.Visibility.Visible Then SetTileSize(atLeastOneTileIsVisible, tileShortLifeItemsSS)
            If tileWagesSS.Visibility = Windows.Visibility.Visible Then SetTileSize(atLeastOneTileIsVisible, tileWagesSS)
            If tileFixedAssetsSS.Visibility = Windows.Visibility.Visible Then SetTileSize(atLeastOneTileIsVisible, tileFixedAssetsSS)
            If tileBankSS.Visibility = Windows.Visibility.Visible Then SetTileSize(atLeastOneTileIsVisible, tileBankSS)
            If tileb2bSS.Visibility = Windows.Visibility.Visible Then SetTileSize(atLeastOneTileIsVisible, tileb2bSS)
            If Me.tileAdminToolsSS.Visibility = Windows.Visibility.Visible Then SetTileSize(atLeastOneTileIsVisible, tileAdminToolsSS)
            ' This group header on tileCompany starts the quick-start group, separate from the
            ' group that SetTileSize heads.
            TileLayoutControl.SetGroupHeader(tileCompany, CoreResources.QuickStartCentre)
            tileCompany.Header = CoreResources.CompanyInformation
            tileBankAccounts.Header = CoreResources.AddSettlementAccounts
            tileChartOfAcc.Header = AccountantResources.AddSubAccounts
            tileAccBalance.Header = AccountantResources.EnterAccBalance
            tilePartners.Header = CoreResources.AddPartners
            tilePartBalance.Header = AccountantResources.EnterPartAccBalance
            tileServices.Header = AccountantResources.AddServices
            tileMaterials.Header = AccountantResources.AddMaterials
            tileWagesAssistant.Header = AccountantResources.WgAstTitle
            tileb2bPublishWizard.Header = CoreResources.b2bPublishWizard
            ' In emergency mode this block is skipped, so the quick-start tiles keep whatever
            ' visibility they already had instead of being collapsed. tileCompany's visibility is
            ' not set in either case.
            If Not Main.BOS.EmergencyMode Then
                ' Six quick-start tiles follow ЛВ_ХАЗ access, materials follows Склад and the
                ' wages assistant follows Заплати, matching the databases used for the module
                ' tiles.
                If Main.BOS.CS.CanAccessDB(ASDB.ЛВ_ХАЗ) Then
                    tileBankAccounts.Visibility = Windows.Visibility.Visible
                    tileChartOfAcc.Visibility = Windows.Visibility.Visible
                    tileAccBalance.Visibility = Windows.Visibility.Visible
                    tilePartners.Visibility = Windows.Visibility.Visible
                    tilePartBalance.Visibility = Windows.Visibility.Visible
                    tileServices.Visibility = Windows.Visibility.Visible
                Else
                    tileBankAccounts.Visibility = Windows.Visibility.Collapsed
                    tileChartOfAcc.Visibility = Windows.Visibility.Collapsed
                    tileAccBalance.Visibility = Windows.Visibility.Collapsed
                    tilePartners.Visibility = Windows.Visibility.Collapsed
                    tilePartBalance.Visibility = Windows.Visibility.Collapsed
                    tileServices.Visibility = Windows.Visibility.Collapsed
                End If
                If Main.BOS.CS.CanAccessDB(ASDB.Склад) Then
                    tileMaterials.Visibility = Windows.Visibility.Visible
                Else
                    tileMaterials.Visibility = Windows.Visibility.Collapsed
                End If
                If Main.BOS.CS.CanAccessDB(ASDB.Заплати) Then
                    tileWagesAssistant.Visibility = Windows.Visibility.Visible
                Else
                    tileWagesAssistant.Visibility = Windows.Visibility.Collapsed
                End If
            End If
            ' Training videos and the b2b publish wizard are collapsed in every run that reaches
            ' this point, emergency mode or not.
            tileTrainingVideos.Visibility = Windows.Visibility.Collapsed
            tileb2bPublishWizard.Visibility = Windows.Visibility.Collapsed
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the options window directly, without the connection, transaction or access checks used
    ''' by the other tiles. There is no Try here, so exceptions are not routed to
    ''' Settings.ErrorHandler by this handler.
    ''' </summary>
    Private Sub TileCompany_Click(sender As Object, e As EventArgs) Handles tileCompany.Click
        Settings.HostingEnvironment.ShowOptionsWindow(True)
    End Sub

    ''' <summary>
    ''' Sets the pattern for each quick-start handler: check the connection, call CheckActiveTrans,
    ''' gate on UserAccess, then open the view with Show(False, True). Any exception from these
    ''' calls goes to Settings.ErrorHandler.
    ''' </summary>
    Private Sub TileBankAccounts_Click(sender As Object, e As EventArgs) Handles tileBankAccounts.Click
        Try
            Settings.CheckConnectionState()
            Main.BOS.CheckActiveTrans()
            ' Either ЛВ_ХАЗ or Банка access lets the view open. AllowOperation below is computed
            ' from ЛВ_ХАЗ alone, though, so a user with only Банка access gets the view with
            ' whatever that ЛВ_ХАЗ query returns.
            If Main.BOS.UserAccess(ASDB.ЛВ_ХАЗ, NavigationBarCommands.AccountInBanks) OrElse Main.BOS.UserAccess(ASDB.Банка, NavigationBarCommands.AccountInBanks) Then
                Dim watch As New AccountInBanksDataView("", "")
                ' A second UserAccess call, with a third argument of False, sets AllowOperation on
                ' the view separately from the gate above.
                watch.AllowOperation = (Main.BOS.UserAccess(ASDB.ЛВ_ХАЗ, NavigationBarCommands.AccountInBanks, False))
                watch.Show(False, True)
            Else
                MessageBox.Show(AccountantResources.AccessDenied, CommonConst.ProgramName, Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Exclamation, Windows.MessageBoxResult.OK)
                Return
            End If
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    Private Sub TileChartOfAcc_Click(sender As Object, e As EventArgs) Handles tileChartOfAcc.Click
        Try
            Settings.CheckConnectionState()
            Main.BOS.CheckActiveTrans()
            ' Gating and AllowOperation both use the ChartOfAccounts command on ЛВ_ХАЗ.
            If Main.BOS.UserAccess(ASDB.ЛВ_ХАЗ, NavigationBarCommands.ChartOfAccounts) Then
                Dim watch As New ChartOfAccountsDataView(False, False)
                watch.AllowOperation = (Main.BOS.UserAccess(ASDB.ЛВ_ХАЗ, NavigationBarCommands.ChartOfAccounts, False))
                watch.Show(False, True)
            Else
                MessageBox.Show(AccountantResources.AccessDenied, CommonConst.ProgramName, Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Exclamation, Windows.MessageBoxResult.OK)
                Return
            End If
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    Private Sub TileAccBalance_Click(sender As Object, e As EventArgs) Handles tileAccBalance.Click
        Try
            Settings.CheckConnectionState()
            Main.BOS.CheckActiveTrans()
            If Main.BOS.UserAccess(ASDB.ЛВ_ХАЗ, NavigationBarCommands.SyntheticAccountsInitialRems) Then
                ' Opens synthetic-account opening balances. The first constructor argument is
                ' False here, while TilePartBalance_Click passes True to the same view type for
                ' AnalyticsInitialRems.
                Dim watch As New AccountsInitialRemsDataView(False, False, False, "", 0)
                watch.AllowOperation = (Main.BOS.UserAccess(ASDB.ЛВ_ХАЗ, NavigationBarCommands.SyntheticAccountsInitialRems, False))
                watch.Show(False, True)
            Else
                MessageBox.Show(AccountantResources.AccessDenied, CommonConst.ProgramName, Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Exclamation, Windows.MessageBoxResult.OK)
                Return
            End If
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    Private Sub TilePartners_Click(sender As Object, e As EventArgs) Handles tilePartners.Click
        Try
            Settings.CheckConnectionState()
            Main.BOS.CheckActiveTrans()
            ' Gating and AllowOperation both use the Partners command on ЛВ_ХАЗ.
            If Main.BOS.UserAccess(ASDB.ЛВ_ХАЗ, NavigationBarCommands.Partners) Then
                Dim watch As New PartnersWithLogDataView(False)
                watch.AllowOperation = (Main.BOS.UserAccess(ASDB.ЛВ_ХАЗ, NavigationBarCommands.Partners, False))
                watch.Show(False, True)
            Else
                MessageBox.Show(AccountantResources.AccessDenied, CommonConst.ProgramName, Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Exclamation, Windows.MessageBoxResult.OK)
                Return
            End If
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    Private Sub TilePartBalance_Click(sender As Object, e As EventArgs) Handles tilePartBalance.Click
        Try
            Settings.CheckConnectionState()
            Main.BOS.CheckActiveTrans()
            If Main.BOS.UserAccess(ASDB.ЛВ_ХАЗ, NavigationBarCommands.AnalyticsInitialRems) Then
                ' Opens the same view type as TileAccBalance_Click, but with the first argument
                ' True and gated on AnalyticsInitialRems instead.
                Dim watch As New AccountsInitialRemsDataView(True, False, False, "", 0)
                watch.AllowOperation = (Main.BOS.UserAccess(ASDB.ЛВ_ХАЗ, NavigationBarCommands.AnalyticsInitialRems, False))
                watch.Show(False, True)
            Else
                MessageBox.Show(AccountantResources.AccessDenied, CommonConst.ProgramName, Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Exclamation, Windows.MessageBoxResult.OK)
                Return
            End If
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    Private Sub TileServices_Click(sender As Object, e As EventArgs) Handles tileServices.Click
        Try
            Settings.CheckConnectionState()
            Main.BOS.CheckActiveTrans()
            ' Gating and AllowOperation both use the Services command on ЛВ_ХАЗ.
            If Main.BOS.UserAccess(ASDB.ЛВ_ХАЗ, NavigationBarCommands.Services) Then
                Dim watch As New ServicesWithPricesDataView(True)
                watch.AllowOperation = (Main.BOS.UserAccess(ASDB.ЛВ_ХАЗ, NavigationBarCommands.Services, False))
                watch.Show(False, True)
            Else
                MessageBox.Show(AccountantResources.AccessDenied, CommonConst.ProgramName, Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Exclamation, Windows.MessageBoxResult.OK)
                Return
            End If
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    Private Sub TileMaterials_Click(sender As Object, e As EventArgs) Handles tileMaterials.Click
        Try
            Settings.CheckConnectionState()
            Main.BOS.CheckActiveTrans()
            ' The click gate checks ЛВ_ХАЗ, while this tile's visibility in MainView_Initialized
            ' follows Склад, so a visible tile can still answer with the access-denied message.
            If Main.BOS.UserAccess(ASDB.ЛВ_ХАЗ, NavigationBarCommands.Materials) Then
                Dim watch As New MaterialsWithPricesDataView(True, True)
                watch.AllowOperation = (Main.BOS.UserAccess(ASDB.ЛВ_ХАЗ, NavigationBarCommands.Materials, False))
                watch.Show(False, True)
            Else
                MessageBox.Show(AccountantResources.AccessDenied, CommonConst.ProgramName, Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Exclamation, Windows.MessageBoxResult.OK)
                Return
            End If
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sizes one module tile; every tile gets height 144. Width 298 equals two 144 widths plus 10
    ''' and is used only on the first call when tilesCountOdd is True. Example with three visible
    ''' tiles: the first gets Large and width 298, and the other two get width 144.
    ''' </summary>
    Private Sub SetTileSize(ByVal tilesCountOdd As Boolean, ByRef tile As Tile)
        ' A Static local in an instance method keeps its value per MainView instance across calls.
        ' It starts True and is never reset, so only the first call on a view sees True.
        Static twoTilesAreShownInTheModule As Boolean = True
        With tile
            If twoTilesAreShownInTheModule AndAlso tilesCountOdd Then
                ' Size is changed only on this branch; the narrow branch leaves Size unchanged and
                ' sets only the width.
                .Size = TileSize.Large
                .Width = 298
            Else
                .Width = 144
            End If
            .Height = 144
        End With
        ' The first sized tile also carries the group header with the program name, and the flag
        ' is then cleared for all later tiles.
        If twoTilesAreShownInTheModule Then
            TileLayoutControl.SetGroupHeader(tile, AccountantResources.ProgramName)
            twoTilesAreShownInTheModule = False
        End If
    End Sub

End Class
