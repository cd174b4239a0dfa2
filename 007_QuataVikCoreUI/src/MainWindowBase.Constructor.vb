Imports System.ComponentModel
Imports DevExpress.Xpf.Bars
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Ribbon
Imports DevExpress.Xpf.Layout.Core

Partial Public MustInherit Class MainWindowBase
    Inherits DevExpress.Xpf.Ribbon.DXRibbonWindow
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Builds the whole window in code, in dependency order. Every bar item is created and
    ''' registered with BarManager first. Links to those items are then placed in the status bar,
    ''' the application menu and the ribbon pages. The docking layout comes next, and all of it goes
    ''' into one DockPanel. That panel becomes BarManager's child, and BarManager becomes the window
    ''' content. Links can only be made from items that already exist, so each item block has to
    ''' stay above every CreateLink call that uses it.
    ''' </summary>
    Public Sub New()
        ' These sizes are the restored size. The window opens maximized a few lines below, so 635
        ' by 430 only shows once the user restores the window from maximized.
        Me.Height = 430
        Me.Width = 635
        ' The id is taken once. It belongs to the running process, so it stays the same for the
        ' window's lifetime.
        ProcessId = Process.GetCurrentProcess().Id
        Me.WindowStyle = WindowStyle.SingleBorderWindow
        Me.WindowState = WindowState.Maximized
        ' The controller has to exist before the status bar section. The notifications binding
        ' there uses it as its Source, and a binding built while the field was still Nothing would
        ' have no object to follow.
        RecentsController = New HistoryController()
        ' BarManager is created before any item because each item block ends by adding the item to
        ' BarManager.Items. Setting Focusable to False keeps keyboard focus from stopping on the
        ' manager itself, which wraps the whole window content.
        BarManager = New DevExpress.Xpf.Bars.BarManager()
        BarManager.Focusable = False

#Region "BAR ITEM OBJECTS"
        ' Login, logout and change password set Glyph and LargeGlyph from the same 32-pixel file.
        ' The other items below mostly use a 16-pixel file for Glyph and a 32-pixel file for
        ' LargeGlyph.
        bLogin = New BarButtonItem()
        With bLogin
            .Content = QuataVik.Core.Resources.Login
            .Glyph = Settings.GetImage("power_button_on_32.png", False, "")
            .LargeGlyph = Settings.GetImage("power_button_on_32.png", False, "")
            .Name = "bLogin"
        End With
        ' Each item is registered with BarManager once. Every place it appears afterwards is a
        ' separate link to this same item.
        BarManager.Items.Add(bLogin)

        bLogout = New BarButtonItem()
        With bLogout
            .Content = QuataVik.Core.Resources.Logout
            .Glyph = Settings.GetImage("power_button_off_32.png", False, "")
            .LargeGlyph = Settings.GetImage("power_button_off_32.png", False, "")
            .Name = "bLogout"
        End With
        BarManager.Items.Add(bLogout)

        bChangePassword = New BarButtonItem()
        With bChangePassword
            .Content = QuataVik.Core.Resources.ChangePassword
            .Glyph = Settings.GetImage("key_32.png", False, "")
            .LargeGlyph = Settings.GetImage("key_32.png", False, "")
            .Name = "bChangePassword"
        End With
        BarManager.Items.Add(bChangePassword)

        bOptionsWindow = New BarButtonItem()
        With bOptionsWindow
            .Content = QuataVik.Core.Resources.Options
            .KeyGesture = New KeyGesture(Key.O, ModifierKeys.Control)
            .Glyph = Settings.GetImage("options_32.png", False, "")
            .LargeGlyph = Settings.GetImage("options_32.png", False, "")
            .Name = "bOptionsWindow"
        End With
        BarManager.Items.Add(bOptionsWindow)

        bExit = New BarButtonItem()
        With bExit
            .Content = QuataVik.Core.Resources.ExitWord
            ' Alt+F4 is also the system close gesture for a window, so this item and the window's
            ' own close share the same keys.
            .KeyGesture = New KeyGesture(Key.F4, ModifierKeys.Alt)
            .Glyph = Settings.GetImage("close_16.png", False, "")
            .LargeGlyph = Settings.GetImage("close_32.png", False, "")
            .Name = "bExit"
        End With
        BarManager.Items.Add(bExit)

        ' Ctrl+F11 opens the explorer panel, and plain F11 is taken by HomePanelItem below. The
        ' two gestures differ only in the Ctrl modifier, so changing either one can make them
        ' collide.
        ExplorerPanelBarItem = New BarButtonItem()
        With ExplorerPanelBarItem
            .Content = QuataVik.Core.Resources.Explorer
            .KeyGesture = New KeyGesture(Key.F11, ModifierKeys.Control)
            .Glyph = Settings.GetImage("pane_expand_32.png", False, "")
            .LargeGlyph = Settings.GetImage("pane_expand_32.png", False, "")
            .Name = "ExplorerPanelBarItem"
        End With
        BarManager.Items.Add(ExplorerPanelBarItem)

        ' This item and bDocumentHistory further down both use the History caption. They are told
        ' apart by their gestures, Ctrl+F10 here and Ctrl+H there, and by where their links are
        ' placed.
        RecentPanelBarItem = New BarButtonItem()
        With RecentPanelBarItem
            .Content = QuataVik.Core.Resources.History
            .KeyGesture = New KeyGesture(Key.F10, ModifierKeys.Control)
            .Glyph = Settings.GetImage("recent-32.png", False, "")
            .LargeGlyph = Settings.GetImage("recent-32.png", False, "")
            .Name = "RecentPanelBarItem"
        End With
        BarManager.Items.Add(RecentPanelBarItem)

        HomePanelItem = New BarButtonItem()
        With HomePanelItem
            .Content = QuataVik.Core.Resources.HomePanel
            .KeyGesture = New KeyGesture(Key.F11)
            .Glyph = Settings.GetImage("home_16.png", False, "")
            .LargeGlyph = Settings.GetImage("home_32.png", False, "")
            .Name = "HomePanelItem"
        End With
        BarManager.Items.Add(HomePanelItem)

        ' From here the window needs three helper variables. They are declared at this point but
        ' stay in scope for the rest of the constructor. dockPanel is assigned in the status bar
        ' section and notificationsBinding just before the notifications icon is bound.
        btnDates = New BarButtonItem()
        ' link is reused for every link built below. Each assignment must be followed by its Add
        ' before the next CreateLink, or the earlier link is lost.
        Dim link As BarItemLink
        Dim dockPanel As DockPanel
        Dim notificationsBinding As Binding
        With btnDates
            .Content = QuataVik.Core.Resources.Dates
            .KeyGesture = New KeyGesture(Key.F12, ModifierKeys.Control)
            ' The glyph comes from the window's CurrentDate through ConvertDateToImageSource, not
            ' from an image file. OneWay means it is redrawn whenever the window raises
            ' PropertyChanged for CurrentDate.
            Dim dateBinding As New Binding("CurrentDate")
            ' FindAncestor only resolves once the link is in this window's visual tree. Until then
            ' the glyph is empty.
            dateBinding.RelativeSource = New RelativeSource() With {.AncestorType = GetType(Window), .Mode = RelativeSourceMode.FindAncestor}
            ' The small and large glyph bindings differ only in ConverterParameter, Small here and
            ' Large below. The converter therefore gets the same CurrentDate value twice and is
            ' told which size to produce.
            dateBinding.Converter = New ConvertDateToImageSource()
            dateBinding.ConverterParameter = "Small"
            dateBinding.Mode = BindingMode.OneWay
            ' The glyph is bound with SetBinding instead of being assigned like the other items. A
            ' later direct assignment to Glyph would replace this binding, and the icon would stop
            ' following CurrentDate.
            .SetBinding(BarItem.GlyphProperty, dateBinding)
            ' A WPF Binding is sealed once it has been used. So the large glyph needs a new
            ' Binding object rather than the first one with a different ConverterParameter.
            dateBinding = New Binding("CurrentDate")
            dateBinding.RelativeSource = New RelativeSource() With {.AncestorType = GetType(Window), .Mode = RelativeSourceMode.FindAncestor}
            dateBinding.Converter = New ConvertDateToImageSource()
            dateBinding.ConverterParameter = "Large"
            dateBinding.Mode = BindingMode.OneWay
            .SetBinding(BarItem.LargeGlyphProperty, dateBinding)
            .Name = "btnDates"
        End With
        BarManager.Items.Add(btnDates)

        btnCalc = New BarButtonItem()
        With btnCalc
            .Content = QuataVik.Core.Resources.Calculator
            .KeyGesture = New KeyGesture(Key.F9, ModifierKeys.Control)
            .Glyph = Settings.GetImage("Calculator_16.png", False, "")
            .LargeGlyph = Settings.GetImage("Calculator_32.png", False, "")
            .Name = "btnCalc"
        End With
        BarManager.Items.Add(btnCalc)

        btnCloseWindows = New BarButtonItem()
        With btnCloseWindows
            .Content = QuataVik.Core.Resources.RibbonCloseAllWnds
            ' Shift+F4 closes all document windows, and Alt+F4 on bExit closes the application.
            ' Only the modifier separates the two, which is worth keeping in mind when reassigning
            ' keys.
            .KeyGesture = New KeyGesture(Key.F4, ModifierKeys.Shift)
            .Glyph = Settings.GetImage("close_all_windows_16.png", False, "")
            .LargeGlyph = Settings.GetImage("close_all_windows_32.png", False, "")
            .Name = "btnCloseWindows"
        End With
        BarManager.Items.Add(btnCloseWindows)

        ' The two spreadsheet items have no gestures. Their only links are built in the
        ' application menu, with the Large ribbon style and centered vertically.
        btnSpreadSheet = New BarButtonItem()
        With btnSpreadSheet
            .Content = QuataVik.Core.Resources.NewSpreadSheet
            .Glyph = Settings.GetImage("spreadsheet_16.png", False, "")
            .LargeGlyph = Settings.GetImage("spreadsheet_32.png", False, "")
            .Name = "btnSpreadSheet"
        End With
        BarManager.Items.Add(btnSpreadSheet)

        btnRestoreConnection = New BarButtonItem()
        With btnRestoreConnection
            .Content = QuataVik.Core.Resources.RestoreConnection
            .Glyph = Settings.GetImage("connect_16.png", False, "")
            .LargeGlyph = Settings.GetImage("connect_32.png", False, "")
            .Name = "btnRestoreConnection"
        End With
        BarManager.Items.Add(btnRestoreConnection)

        btnSpreadSheetOpen = New BarButtonItem()
        With btnSpreadSheetOpen
            .Content = QuataVik.Core.Resources.OpenSpreadSheet
            .Glyph = Settings.GetImage("open_16.png", False, "")
            .LargeGlyph = Settings.GetImage("open_32.png", False, "")
            .Name = "btnSpreadSheetOpen"
        End With
        BarManager.Items.Add(btnSpreadSheetOpen)

        ' The four record commands use Ctrl+N, Ctrl+E, Ctrl+D and Ctrl+Y. The ribbon shows Add as
        ' its one large link, and Edit, Delete and Copy as small links beside it.
        bDataViewAdd = New BarButtonItem()
        With bDataViewAdd
            .Content = QuataVik.Core.Resources.NewAdd
            .KeyGesture = New KeyGesture(Key.N, ModifierKeys.Control)
            .Glyph = Settings.GetImage("add_16.png", False, "")
            .LargeGlyph = Settings.GetImage("add_32.png", False, "")
            .Name = "bDataViewAdd"
        End With
        BarManager.Items.Add(bDataViewAdd)

        bDataViewEdit = New BarButtonItem()
        With bDataViewEdit
            ' The caption is chosen from SystemType once, at construction. In a SalesManagement system
            ' the same button and Ctrl+E read as Open instead of Edit.
            .Content = If(SettingsHelper.SystemType = SystemTypes.SalesManagement, QuataVik.Core.Resources.Open, QuataVik.Core.Resources.Edit)
            .KeyGesture = New KeyGesture(Key.E, ModifierKeys.Control)
            .Glyph = Settings.GetImage("edit_16.png", False, "")
            .LargeGlyph = Settings.GetImage("edit_32.png", False, "")
            .Name = "bDataViewEdit"
            ' High-quality scaling is set only on edit, delete, copy, refresh, document preview
            ' and history. The other glyphs keep the default scaling.
            RenderOptions.SetBitmapScalingMode(bDataViewEdit, BitmapScalingMode.HighQuality)
        End With
        BarManager.Items.Add(bDataViewEdit)

        bDataViewDelete = New BarButtonItem()
        With bDataViewDelete
            .Content = QuataVik.Core.Resources.Delete
            .KeyGesture = New KeyGesture(Key.D, ModifierKeys.Control)
            .Glyph = Settings.GetImage("delete_16.png", False, "")
            .LargeGlyph = Settings.GetImage("delete_32.png", False, "")
            .Name = "bDataViewDelete"
            RenderOptions.SetBitmapScalingMode(bDataViewDelete, BitmapScalingMode.HighQuality)
        End With
        BarManager.Items.Add(bDataViewDelete)

        bDataViewCreateCopy = New BarButtonItem()
        With bDataViewCreateCopy
            .Content = QuataVik.Core.Resources.Copy
            .KeyGesture = New KeyGesture(Key.Y, ModifierKeys.Control)
            .Glyph = Settings.GetImage("doc_copy_16.png", False, "")
            .LargeGlyph = Settings.GetImage("doc_copy_32.png", False, "")
            .Name = "bDataViewCreateCopy"
            RenderOptions.SetBitmapScalingMode(bDataViewCreateCopy, BitmapScalingMode.HighQuality)
        End With
        BarManager.Items.Add(bDataViewCreateCopy)

        ' ShowDialog uses the table_refresh glyph and Ctrl+G, while the separate Refresh item
        ' below uses refresh glyphs and Ctrl+R. The glyph names alone do not tell these two
        ' commands apart.
        bShowDataViewDialog = New BarButtonItem()
        With bShowDataViewDialog
            .Content = QuataVik.Core.Resources.ShowDialog
            .KeyGesture = New KeyGesture(Key.G, ModifierKeys.Control)
            .Glyph = Settings.GetImage("table_refresh_16.png", False, "")
            .LargeGlyph = Settings.GetImage("table_refresh_32.png", False, "")
            .Name = "bShowDataViewDialog"
        End With
        BarManager.Items.Add(bShowDataViewDialog)

        bRefreshDataView = New BarButtonItem()
        With bRefreshDataView
            .Content = QuataVik.Core.Resources.Refresh
            .KeyGesture = New KeyGesture(Key.R, ModifierKeys.Control)
            .Glyph = Settings.GetImage("refresh_16.png", False, "")
            .LargeGlyph = Settings.GetImage("refresh_32.png", False, "")
            .Name = "bRefreshDataView"
            RenderOptions.SetBitmapScalingMode(bRefreshDataView, BitmapScalingMode.HighQuality)
        End With
        BarManager.Items.Add(bRefreshDataView)

        bExportXls = New BarButtonItem()
        With bExportXls
            ' These captions are literal English strings, not resource entries, so they are not
            ' localized like the rest of the menu.
            .Content = "Export to xls"
            .Name = "bExportXls"
        End With
        BarManager.Items.Add(bExportXls)

        ' Of the two export formats, only xlsx has a gesture, Ctrl+F2. Neither item sets a glyph,
        ' so within the export submenu they show their captions only.
        bExportXlsX = New BarButtonItem()
        With bExportXlsX
            .Content = "Export to xlsx"
            .KeyGesture = New KeyGesture(Key.F2, ModifierKeys.Control)
            .Name = "bExportXlsX"
        End With
        BarManager.Items.Add(bExportXlsX)

        ' The sub item's links are built from bExportXls and bExportXlsX, which are already
        ' registered with BarManager just above. The sub item itself is registered right after its
        ' With block.
        bExportToExcel = New BarSubItem()
        With bExportToExcel
            .Content = QuataVik.Core.Resources.ExportToExcel
            .Glyph = Settings.GetImage("table_export_excel_16.png", False, "")
            .LargeGlyph = Settings.GetImage("table_export_excel_32.png", False, "")
            .Name = "bExportToExcel"
            ' Both export formats are reached only through the bExportToExcel submenu. With
            ' Replace, a merged bar link in the same place takes the place of each one.
            link = bExportXls.CreateLink()
            link.MergeType = BarItemMergeType.Replace
            .ItemLinks.Add(link)
            link = bExportXlsX.CreateLink()
            link.MergeType = BarItemMergeType.Replace
            .ItemLinks.Add(link)
        End With
        BarManager.Items.Add(bExportToExcel)

        ' A BarCheckItem keeps its checked state on the item. Every link to cmdGroupPanel
        ' therefore shows the same state, and toggling any one of them toggles them all.
        cmdGroupPanel = New BarCheckItem()
        With cmdGroupPanel
            .Content = QuataVik.Core.Resources.Grouping
            .Glyph = Settings.GetImage("group_panel_16.png", False, "")
            .LargeGlyph = Settings.GetImage("group_panel_32.png", False, "")
            .Name = "cmdGroupPanel"
        End With
        BarManager.Items.Add(cmdGroupPanel)

        cmdAutoFilter = New BarCheckItem()
        With cmdAutoFilter
            .Content = QuataVik.Core.Resources.ShowFilterRow
            .Glyph = Settings.GetImage("table_filter_row_16.png", False, "")
            .LargeGlyph = Settings.GetImage("table_filter_row_32.png", False, "")
            .Name = "cmdAutoFilter"
        End With
        BarManager.Items.Add(cmdAutoFilter)

        cmdFind = New BarButtonItem()
        With cmdFind
            .Content = QuataVik.Core.Resources.Find
            .KeyGesture = New KeyGesture(Key.F, ModifierKeys.Control)
            .Glyph = Settings.GetImage("find_16.png", False, "")
            .LargeGlyph = Settings.GetImage("find_32.png", False, "")
            .Name = "cmdFind"
        End With
        BarManager.Items.Add(cmdFind)

        cmdClearSort = New BarButtonItem()
        With cmdClearSort
            .Content = QuataVik.Core.Resources.ClearSortShort
            .Glyph = Settings.GetImage("sort_clear_all_16.png", False, "")
            .LargeGlyph = Settings.GetImage("sort_clear_all_32.png", False, "")
            .Name = "cmdClearSort"
        End With
        BarManager.Items.Add(cmdClearSort)

        btnFilterSelected = New BarButtonItem()
        With btnFilterSelected
            .Content = QuataVik.Core.Resources.FilterSelected
            .KeyGesture = New KeyGesture(Key.I, ModifierKeys.Control)
            .Glyph = Settings.GetImage("Filter_selected_16.png", False, "")
            .LargeGlyph = Settings.GetImage("Filter_selected_32.png", False, "")
            .Name = "btnFilterSelected"
        End With
        BarManager.Items.Add(btnFilterSelected)

        ' Print preview is Shift+F5 and print is Ctrl+P. Plain F5 goes to bDataViewDocument below,
        ' so the data view preview and the document preview differ only in the Shift modifier.
        bPrintPreview = New BarButtonItem()
        With bPrintPreview
            .Content = QuataVik.Core.Resources.PrintPreview
            .KeyGesture = New KeyGesture(Key.F5, ModifierKeys.Shift)
            .Glyph = Settings.GetImage("table_preview_16.png", False, "")
            .LargeGlyph = Settings.GetImage("table_preview_32.png", False, "")
            .Name = "bPrintPreview"
        End With
        BarManager.Items.Add(bPrintPreview)

        bPrint = New BarButtonItem()
        With bPrint
            .Content = QuataVik.Core.Resources.Print
            .KeyGesture = New KeyGesture(Key.P, ModifierKeys.Control)
            .Glyph = Settings.GetImage("print_16.png", False, "")
            .LargeGlyph = Settings.GetImage("print_32.png", False, "")
            .Name = "bPrint"
        End With
        BarManager.Items.Add(bPrint)

        bPrintOptions = New BarButtonItem()
        With bPrintOptions
            .Content = QuataVik.Core.Resources.PreviewOptions
            .Glyph = Settings.GetImage("page_setup_16.png", False, "")
            .LargeGlyph = Settings.GetImage("page_setup_32.png", False, "")
            .Name = "bPrintOptions"
        End With
        BarManager.Items.Add(bPrintOptions)

        bDataViewDocument = New BarButtonItem()
        With bDataViewDocument
            .Content = QuataVik.Core.Resources.PrintPreview
            ' bPrintPreview and this item show the same PrintPreview caption. They are told apart
            ' by their gestures, Shift+F5 here versus F5, and by their groups.
            .KeyGesture = New KeyGesture(Key.F5)
            .Glyph = Settings.GetImage("doc_preview_16.png", False, "")
            .LargeGlyph = Settings.GetImage("doc_preview_32.png", False, "")
            .Name = "bDataViewDocument"
            RenderOptions.SetBitmapScalingMode(bDataViewDocument, BitmapScalingMode.HighQuality)
        End With
        BarManager.Items.Add(bDataViewDocument)

        ' This item shares the ExportToExcel caption with the bExportToExcel submenu. It uses
        ' doc_export_excel glyphs, the Ctrl+F8 gesture and a link in the Documents group, where
        ' the submenu has table glyphs and sits in the DataView group.
        bExportDocumentExcel = New BarButtonItem()
        With bExportDocumentExcel
            .Content = QuataVik.Core.Resources.ExportToExcel
            .KeyGesture = New KeyGesture(Key.F8, ModifierKeys.Control)
            .Glyph = Settings.GetImage("doc_export_excel_16.png", False, "")
            .LargeGlyph = Settings.GetImage("doc_export_excel_32.png", False, "")
            .Name = "bExportDocumentExcel"
        End With
        BarManager.Items.Add(bExportDocumentExcel)

        bDocumentHistory = New BarButtonItem()
        With bDocumentHistory
            .Content = QuataVik.Core.Resources.History
            .KeyGesture = New KeyGesture(Key.H, ModifierKeys.Control)
            .Glyph = Settings.GetImage("history_16.png", False, "")
            .LargeGlyph = Settings.GetImage("history_32.png", False, "")
            .Name = "bDocumentHistory"
            RenderOptions.SetBitmapScalingMode(bDocumentHistory, BitmapScalingMode.HighQuality)
        End With
        BarManager.Items.Add(bDocumentHistory)

        cmdShowTransactions = New BarCheckItem()
        With cmdShowTransactions
            .Content = QuataVik.Core.Resources.ViewTrans
            .Glyph = Settings.GetImage("show_transactions_16.png", False, "")
            .LargeGlyph = Settings.GetImage("show_transactions_32.png", False, "")
            .Name = "cmdShowTransactions"
        End With
        BarManager.Items.Add(cmdShowTransactions)

        BarButtonHelp = New BarButtonItem()
        With BarButtonHelp
            .Content = QuataVik.Core.Resources.Help
            .KeyGesture = New KeyGesture(Key.F1)
            .Glyph = Settings.GetImage("help_16.png", False, "")
            .LargeGlyph = Settings.GetImage("help_32.png", False, "")
            .Name = "BarButtonHelp"
        End With
        BarManager.Items.Add(BarButtonHelp)

        ' The About caption is a literal string, like the two export items, rather than a resource
        ' entry.
        BarButtonAbout = New BarButtonItem()
        With BarButtonAbout
            .Content = "About"
            .Glyph = Settings.GetImage("information_16.png", False, "")
            .LargeGlyph = Settings.GetImage("information_32.png", False, "")
            .Name = "BarButtonAbout"
        End With
        BarManager.Items.Add(BarButtonAbout)

        BarButtonKB = New BarButtonItem()
        With BarButtonKB
            .Content = QuataVik.Core.Resources.KnowledgeBase
            .Glyph = Settings.GetImage("books_stack_16.png", False, "")
            .LargeGlyph = Settings.GetImage("books_stack_32.png", False, "")
            .Name = "BarButtonKB"
        End With
        BarManager.Items.Add(BarButtonKB)

        BarButtonOnlineSupport = New BarButtonItem()
        With BarButtonOnlineSupport
            .Content = QuataVik.Core.Resources.TeamViewer
            .Glyph = Settings.GetImage("TeamViewer_16.png", False, "")
            .LargeGlyph = Settings.GetImage("TeamViewer_32.png", False, "")
            .Name = "BarButtonOnlineSupport"
        End With
        BarManager.Items.Add(BarButtonOnlineSupport)

        ' The live chat caption, the web site caption below and the online group caption are each
        ' chosen once from SettingsHelper.Localization. If Localization is Armenia, the QuataVik
        ' text is used, and the TelneTorware text otherwise. A later change to Localization does
        ' not relabel these items.
        BarButtonLiveChat = New BarButtonItem()
        With BarButtonLiveChat
            .Content = If(SettingsHelper.Localization = Localizations.Armenia, QuataVik.Core.Resources.QuataVikLiveChat, QuataVik.Core.Resources.TelneTorwareLiveChat)
            .Glyph = Settings.GetImage("Chat_16.png", False, "")
            .LargeGlyph = Settings.GetImage("Chat_32.png", False, "")
            .Name = "BarButtonLiveChat"
        End With
        BarManager.Items.Add(BarButtonLiveChat)

        BarButtonWebDownload = New BarButtonItem()
        With BarButtonWebDownload
            .Content = QuataVik.Core.Resources.TempSmall
            .Glyph = Settings.GetImage("download_16.png", False, "")
            .LargeGlyph = Settings.GetImage("download_32.png", False, "")
            .Name = "BarButtonWebDownload"
        End With
        BarManager.Items.Add(BarButtonWebDownload)

        BarButtonWebSite = New BarButtonItem()
        With BarButtonWebSite
            .Content = If(SettingsHelper.Localization = Localizations.Armenia, QuataVik.Core.Resources.QuataVikHomePage, QuataVik.Core.Resources.TelneTorwareHomePage)
            .Name = "BarButtonWebSite"
        End With
        BarManager.Items.Add(BarButtonWebSite)

        ' Update check, YouTube and web site set only some of their glyphs here. Check for updates
        ' and YouTube set just LargeGlyph, and the web site item sets neither glyph.
        BarButtonCheckForUpdate = New BarButtonItem()
        With BarButtonCheckForUpdate
            .Content = QuataVik.Core.Resources.CheckForUpdates
            .LargeGlyph = Settings.GetImage("Update_32.png", False, "")
            .Name = "BarButtonCheckForUpdate"
        End With
        BarManager.Items.Add(BarButtonCheckForUpdate)

        BarButtonCheckOnlineServices = New BarButtonItem()
        With BarButtonCheckOnlineServices
            .Content = QuataVik.Core.Resources.CheckOnlineServices
            .LargeGlyph = Settings.GetImage("b2b_check_32.png", False, "")
            .Glyph = Settings.GetImage("b2b_check_16.png", False, "")
            .Name = "BarButtonCheckOnlineServices"
        End With
        BarManager.Items.Add(BarButtonCheckOnlineServices)

        BarButtonUpdateAvailable = New BarButtonItem()
        With BarButtonUpdateAvailable
            .Content = QuataVik.Core.Resources.UpdateAvailable
            .Glyph = Settings.GetImage("software_update_available_16.png", False, "")
            .LargeGlyph = Settings.GetImage("software_update_available_32.png", False, "")
            .Name = "BarButtonUpdateAvailable"
        End With
        BarManager.Items.Add(BarButtonUpdateAvailable)

        BarButtonYouTube = New BarButtonItem()
        With BarButtonYouTube
            .Content = QuataVik.Core.Resources.YouTube
            .LargeGlyph = Settings.GetImage("Youtube_32.png", False, "")
            .Name = "BarButtonYouTube"
        End With
        BarManager.Items.Add(BarButtonYouTube)

        ' The two favorites items set only a 16-pixel Glyph and no LargeGlyph.
        btnAddToFavorites = New BarButtonItem()
        With btnAddToFavorites
            .Content = QuataVik.Core.Resources.AddToFavorites
            .Glyph = Settings.GetImage("Favorite_16.png", False, "")
            .Name = "btnAddToFavorites"
        End With
        BarManager.Items.Add(btnAddToFavorites)

        btnRemoveFromFavorites = New BarButtonItem()
        With btnRemoveFromFavorites
            .Content = QuataVik.Core.Resources.RemoveFromFavorites
            .Glyph = Settings.GetImage("favorite_delete_16.png", False, "")
            .Name = "btnRemoveFromFavorites"
        End With
        BarManager.Items.Add(btnRemoveFromFavorites)
#End Region

#Region "RocketBottomBar"
        ' The current-row and selected-rows cells use Fill, so they share whatever width is left.
        ' ItemMinWidth 150 and 50 keep them readable when the bar is narrow.
        Me.StatusBarCurrentRowInner = New BarStaticItem() With {.Content = "", .ItemMinWidth = 150, .AutoSizeMode = BarItemAutoSizeMode.Fill, .ContentAlignment = HorizontalAlignment.Center, .Focusable = False}
        Me.StatusBarSelectedRowsInner = New BarStaticItem() With {.Content = "", .ItemMinWidth = 50, .AutoSizeMode = BarItemAutoSizeMode.Fill, .ContentAlignment = HorizontalAlignment.Center, .Focusable = False}
        ' The database name, login and work period cells keep their default sizing. Only the work
        ' period is set to size to its content, with a floor of 100. The database name and login
        ' cells rely on ItemMinWidth values of 100 and 40.
        Me.StatusBarDBNameInner = New BarStaticItem() With {.Content = "", .ItemMinWidth = 100}
        Me.StatusBarLoginInner = New BarStaticItem() With {.Content = "", .ItemMinWidth = 40}
        Me.StatusBarWorkPeriod = New BarStaticItem() With {.Content = "", .ItemMinWidth = 100, .AutoSizeMode = BarItemAutoSizeMode.Content}
        ' The notifications button starts with empty Content, so only its glyph and tooltip show.
        ' Whether it is visible at all is set by the NewItemsMode binding further down.
        Me.StatusBarNewNotifications = New BarButtonItem() With {.Content = "", .ToolTip = QuataVik.Core.Resources.Notifications, .Glyph = Settings.GetImage("notification_16.png", False, "")}

        dockPanel = New DockPanel() With {.UseLayoutRounding = True}

        ' DockPanel lays out children in the order they are added. The left bar container goes in
        ' first, so it takes the full height at the left edge, and the later bottom and top
        ' children span only the width to its right.
        LeftDockControl = New BarContainerControl() With {.Orientation = Orientation.Vertical, .UseLayoutRounding = True, .Focusable = False}
        DockPanel.SetDock(LeftDockControl, Dock.Left)
        dockPanel.Children.Add(LeftDockControl)

        ' BottomDockControl is docked Bottom before RibbonStatusBar, so it takes the lowest strip.
        ' The status bar, docked Bottom second, sits directly above it.
        BottomDockControl = New BarContainerControl() With {.UseLayoutRounding = True, .Focusable = False}
        DockPanel.SetDock(BottomDockControl, Dock.Bottom)
        dockPanel.Children.Add(BottomDockControl)

        RibbonStatusBar = New RibbonStatusBarControl() With {.UseLayoutRounding = True, .Focusable = False}
        DockPanel.SetDock(RibbonStatusBar, Dock.Bottom)
        dockPanel.Children.Add(RibbonStatusBar)

        ' The current-row and selected-rows links are built into the shared link variable.
        ' MergeType and Focusable are set on each one before it is added, because the next
        ' CreateLink overwrites the variable.
        link = StatusBarCurrentRowInner.CreateLink()
        ' Replace lets a merged status bar item take this slot instead of being added beside it.
        link.MergeType = BarItemMergeType.Replace
        ' The status links are not focusable, so Tab and arrow keys skip the status bar.
        link.Focusable = False
        RibbonStatusBar.LeftItemLinks.Add(link)
        link = StatusBarSelectedRowsInner.CreateLink()
        link.MergeType = BarItemMergeType.Replace
        link.Focusable = False
        RibbonStatusBar.LeftItemLinks.Add(link)
        ' The database name, login and work period links are added straight from CreateLink. They
        ' keep the default merge type and default focusability.
        RibbonStatusBar.LeftItemLinks.Add(StatusBarDBNameInner.CreateLink())
        RibbonStatusBar.LeftItemLinks.Add(StatusBarLoginInner.CreateLink())
        RibbonStatusBar.LeftItemLinks.Add(StatusBarWorkPeriod.CreateLink())

        StatusBarDemoMode = New BarStaticItem()
        With StatusBarDemoMode
            .Name = "StatusBarDemoMode"
            .Content = QuataVik.Core.Resources.DemoVersion
            .AutoSizeMode = BarItemAutoSizeMode.Fill
            .ContentAlignment = HorizontalAlignment.Center
            ' The demo label uses a template rather than plain text styling. It still reads its
            ' text from Content.
            .ContentTemplate = CType(FindResource(New ComponentResourceKey(GetType(MainWindowBase), "DemoTemplate")), DataTemplate)
            ' The demo label starts hidden. It is only seen once something sets IsVisible to True.
            .IsVisible = False
        End With

        ' The key serial cell also starts hidden, and it keeps Fill sizing so that when shown it
        ' shares space with the demo label.
        Me.StatusBarKeySerial = New BarStaticItem() With {.Content = "", .ItemMinWidth = 100, .AutoSizeMode = BarItemAutoSizeMode.Fill, .ContentAlignment = HorizontalAlignment.Center, .IsVisible = False}
        ' Double-clicking the serial runs CopyKeySerial. The item is not focusable-free like the
        ' row counters, so keep this handler if the item changes.
        AddHandler StatusBarKeySerial.ItemDoubleClick, AddressOf CopyKeySerial

        ' These three right-side entries are passed as items, not built with CreateLink. No link
        ' variable is kept for them, so their merge type and focus settings stay at the defaults.
        RibbonStatusBar.RightItemLinks.Add(StatusBarDemoMode)
        RibbonStatusBar.RightItemLinks.Add(StatusBarKeySerial)
        RibbonStatusBar.RightItemLinks.Add(StatusBarNewNotifications)

        ' Source is set explicitly, so the notifications icon follows RecentsController and not
        ' the DataContext. No converter is set, so NewItemsMode must produce a Boolean for
        ' IsVisible.
        notificationsBinding = New Binding("NewItemsMode")
        notificationsBinding.Source = RecentsController
        notificationsBinding.Mode = BindingMode.OneWay
        ' UpdateSourceTrigger only affects writes back to the source. This binding is OneWay, so
        ' the icon only reads NewItemsMode and never writes it.
        notificationsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        StatusBarNewNotifications.SetBinding(BarItem.IsVisibleProperty, notificationsBinding)
#End Region

#Region "RocketTopBar"
        ' The ribbon is docked Top but is added to dockPanel only after the status bar pieces. It
        ' therefore fills the top strip to the right of LeftDockControl.
        Ribbon = New DevExpress.Xpf.Ribbon.RibbonControl()
        DockPanel.SetDock(Ribbon, Dock.Top)
        With Ribbon
            ' AllowCustomization False keeps users from rearranging the ribbon. The layout built
            ' here is therefore the one they always see.
            .RibbonStyle = RibbonStyle.Office2010
            .UseLayoutRounding = True
            .AllowCustomization = False
            .IsTabStop = False
            ' AllowDrop here, together with AllowDrop on the favorites page, is what lets
            ' drag-and-drop targets receive drops on the ribbon.
            .AllowDrop = True
            ' The menu is stored in the ApplicationMenu field before it is assigned to the ribbon,
            ' so later code can reach the same menu through that field.
            ApplicationMenu = New DevExpress.Xpf.Ribbon.ApplicationMenu()
            .ApplicationMenu = ApplicationMenu
            Dim favoritesGroup As RibbonPageGroup
            With ApplicationMenu
                .RightPaneWidth = 200
                ' The application menu lists, in order: account actions, options, restore
                ' connection and the panel toggles. A separator follows, then the two large
                ' spreadsheet commands, another separator, and Exit last.
                .ItemLinks.Add(bLogin.CreateLink())
                .ItemLinks.Add(bLogout.CreateLink())
                .ItemLinks.Add(bChangePassword.CreateLink())
                link = bOptionsWindow.CreateLink()
                ' MergeOrder 0 with Add fixes where the options link lands when another bar's
                ' links are merged into the application menu.
                link.MergeOrder = 0
                link.MergeType = BarItemMergeType.Add
                .ItemLinks.Add(link)
                .ItemLinks.Add(btnRestoreConnection.CreateLink())
                .ItemLinks.Add(ExplorerPanelBarItem.CreateLink())
                ' The link is stored in a field because the link, not the item, carries the
                ' visibility. It starts hidden, and showing it later means setting IsVisible on
                ' RecentPanelBarItemLink.
                RecentPanelBarItemLink = RecentPanelBarItem.CreateLink()
                .ItemLinks.Add(RecentPanelBarItemLink)
                RecentPanelBarItemLink.IsVisible = False
                ' AllowHomePanel is read only once, here in the constructor. Changing it after
                ' construction neither adds nor removes the home panel link.
                If AllowHomePanel Then
                    .ItemLinks.Add(HomePanelItem.CreateLink())
                End If
                .ItemLinks.Add(New BarItemLinkSeparator())
                ' The spreadsheet links are given the Large ribbon style and centered vertically.
                ' This makes them stand out from the plain links above the separator.
                link = btnSpreadSheet.CreateLink()
                link.RibbonStyle = RibbonItemStyles.Large
                link.VerticalAlignment = VerticalAlignment.Center
                .ItemLinks.Add(link)
                link = btnSpreadSheetOpen.CreateLink()
                link.RibbonStyle = RibbonItemStyles.Large
                link.VerticalAlignment = VerticalAlignment.Center
                .ItemLinks.Add(link)
                .ItemLinks.Add(New BarItemLinkSeparator())
                .ItemLinks.Add(bExit.CreateLink())
            End With
            ' btnCloseWindows gets two links: this one on the quick access toolbar, and a large
            ' one in the Windows group further down. Both fire the same item.
            .ToolbarItemLinks.Add(btnCloseWindows.CreateLink())
            ' Home, Favorites and Help all go into this one default category. They appear in the
            ' order they are added.
            RibbonDefaultPageCategory = New DevExpress.Xpf.Ribbon.RibbonDefaultPageCategory()
            .Categories.Add(RibbonDefaultPageCategory)

            ' Home page
            RibbonPageHome = New RibbonPage()
            RibbonPageHome.Name = "RibbonPageHome"
            RibbonDefaultPageCategory.Pages.Add(RibbonPageHome)
            RibbonPageHome.Caption = QuataVik.Core.Resources.Home
            ' MergeOrder 0 sets where the Home page goes when ribbons are merged.
            RibbonPageHome.MergeOrder = 0

            ' AllowCollapse is False on each group built here, so the groups keep their full
            ' layout instead of folding into a single button when the ribbon is narrow.
            RibbonPageGroupRecords = New RibbonPageGroup()
            RibbonPageHome.Groups.Add(RibbonPageGroupRecords)
            With RibbonPageGroupRecords
                .Caption = QuataVik.Core.Resources.Records
                .AllowCollapse = False
                .Glyph = Settings.GetImage("add_small_32.png", False, "")
                .Name = "RibbonPageGroupRecords"
                link = bDataViewAdd.CreateLink()
                ' This is the only ribbon link given a Name, so it is the one that can be found by
                ' name.
                link.Name = "bDataViewAdd_Link"
                link.RibbonStyle = RibbonItemStyles.Large
                .ItemLinks.Add(link)
                link = bDataViewEdit.CreateLink()
                link.RibbonStyle = RibbonItemStyles.SmallWithText
                .ItemLinks.Add(link)
                link = bDataViewDelete.CreateLink()
                link.RibbonStyle = RibbonItemStyles.SmallWithText
                .ItemLinks.Add(link)
                link = bDataViewCreateCopy.CreateLink()
                link.RibbonStyle = RibbonItemStyles.SmallWithText
                .ItemLinks.Add(link)
            End With

            RibbonPageGroupDataView = New RibbonPageGroup()
            RibbonPageHome.Groups.Add(RibbonPageGroupDataView)
            With RibbonPageGroupDataView
                .Caption = QuataVik.Core.Resources.DataView
                .AllowCollapse = False
                .Glyph = Settings.GetImage("table_16.png", False, "")
                .Name = "RibbonPageGroupDataView"
                ' In the DataView group, the show-dialog and find links are Large and the rest are
                ' SmallWithText. The separator splits view and export commands from find and
                ' filter commands.
                link = bShowDataViewDialog.CreateLink()
                link.RibbonStyle = RibbonItemStyles.Large
                .ItemLinks.Add(link)
                link = bRefreshDataView.CreateLink()
                link.RibbonStyle = RibbonItemStyles.SmallWithText
                .ItemLinks.Add(link)
                ' The ribbon link points at the bExportToExcel sub item, so clicking it opens the
                ' submenu with the xls and xlsx entries built earlier.
                link = bExportToExcel.CreateLink()
                link.RibbonStyle = RibbonItemStyles.SmallWithText
                .ItemLinks.Add(link)
                link = cmdGroupPanel.CreateLink()
                link.RibbonStyle = RibbonItemStyles.SmallWithText
                .ItemLinks.Add(link)
                .ItemLinks.Add(New BarItemLinkSeparator())
                link = cmdFind.CreateLink()
                link.RibbonStyle = RibbonItemStyles.Large
                .ItemLinks.Add(link)
                link = cmdAutoFilter.CreateLink()
                link.RibbonStyle = RibbonItemStyles.SmallWithText
                .ItemLinks.Add(link)
                link = btnFilterSelected.CreateLink()
                link.RibbonStyle = RibbonItemStyles.SmallWithText
                .ItemLinks.Add(link)
                link = cmdClearSort.CreateLink()
                link.RibbonStyle = RibbonItemStyles.SmallWithText
                .ItemLinks.Add(link)
            End With

            RibbonPageGroupPrint = New RibbonPageGroup()
            RibbonPageHome.Groups.Add(RibbonPageGroupPrint)
            With RibbonPageGroupPrint
                .Caption = QuataVik.Core.Resources.Print
                .AllowCollapse = False
                .Glyph = Settings.GetImage("print_16.png", False, "")
                .Name = "RibbonPageGroupPrint"
                ' Only print preview is a large link here. Print and preview options sit beside it
                ' as small links.
                link = bPrintPreview.CreateLink()
                link.RibbonStyle = RibbonItemStyles.Large
                .ItemLinks.Add(link)
                link = bPrint.CreateLink()
                link.RibbonStyle = RibbonItemStyles.SmallWithText
                .ItemLinks.Add(link)
                link = bPrintOptions.CreateLink()
                link.RibbonStyle = RibbonItemStyles.SmallWithText
                .ItemLinks.Add(link)
            End With

            RibbonPageGroupDocument = New RibbonPageGroup()
            RibbonPageHome.Groups.Add(RibbonPageGroupDocument)
            With RibbonPageGroupDocument
                .Caption = QuataVik.Core.Resources.Documents
                .AllowCollapse = False
                .Glyph = Settings.GetImage("doc_preview_16.png", False, "")
                .Name = "RibbonPageGroupDocument"
                ' The transactions toggle is the large link of the Documents group. Because it is
                ' a BarCheckItem, its checked look follows the item's state.
                link = cmdShowTransactions.CreateLink()
                link.RibbonStyle = RibbonItemStyles.Large
                ' Replace makes a merged transactions toggle take this link's place instead of
                ' showing two.
                link.MergeType = BarItemMergeType.Replace
                .ItemLinks.Add(link)
                link = bDataViewDocument.CreateLink()
                link.RibbonStyle = RibbonItemStyles.SmallWithText
                .ItemLinks.Add(link)
                link = bExportDocumentExcel.CreateLink()
                link.RibbonStyle = RibbonItemStyles.SmallWithText
                .ItemLinks.Add(link)
                link = bDocumentHistory.CreateLink()
                link.RibbonStyle = RibbonItemStyles.SmallWithText
                .ItemLinks.Add(link)
            End With

            ' The field is named RibbonPageDates but the group is captioned Tools. Lookups by name
            ' must use RibbonPageDates.
            RibbonPageDates = New RibbonPageGroup()
            RibbonPageHome.Groups.Add(RibbonPageDates)
            With RibbonPageDates
                .Caption = QuataVik.Core.Resources.Tools
                .AllowCollapse = False
                .Name = "RibbonPageDates"
                ' This link is Large, so it shows the LargeGlyph bound with the Large converter
                ' parameter. Small-style links of btnDates would show the Small binding instead.
                link = btnDates.CreateLink()
                link.RibbonStyle = RibbonItemStyles.Large
                link.VerticalAlignment = VerticalAlignment.Center
                .ItemLinks.Add(link)
                link = btnCalc.CreateLink()
                link.RibbonStyle = RibbonItemStyles.Large
                link.VerticalAlignment = VerticalAlignment.Center
                .ItemLinks.Add(link)
            End With

            RibbonPageWindows = New RibbonPageGroup()
            RibbonPageHome.Groups.Add(RibbonPageWindows)
            With RibbonPageWindows
                .Caption = QuataVik.Core.Resources.RibbonPageWindows
                .AllowCollapse = False
                .Name = "RibbonPageWindows"
                link = btnCloseWindows.CreateLink()
                link.RibbonStyle = RibbonItemStyles.Large
                link.VerticalAlignment = VerticalAlignment.Center
                .ItemLinks.Add(link)
            End With

            ' Favorites page
            RibbonPageFavorites = New RibbonPage()
            RibbonPageFavorites.Name = "RibbonPageFavorites"
            ' The favorites page is the only page given a CaptionTemplate, so its header is drawn
            ' by the DemoTemplate-style resource lookup rather than as plain caption text.
            RibbonPageFavorites.CaptionTemplate = CType(FindResource(New ComponentResourceKey(GetType(MainWindowBase), "RibbonPageHeaderTemplate")), DataTemplate)
            RibbonDefaultPageCategory.Pages.Add(RibbonPageFavorites)
            RibbonPageFavorites.AllowDrop = True
            RibbonPageFavorites.Caption = QuataVik.Core.Resources.RibbonPageFavorites
            ' This group is kept only in a local variable. Code that fills the favorites page has
            ' to reach it through RibbonPageFavorites.Groups.
            favoritesGroup = New RibbonPageGroup()
            favoritesGroup.AllowCollapse = False
            RibbonPageFavorites.Groups.Add(favoritesGroup)

            ' Help page
            RibbonPageHelp = New RibbonPage()
            RibbonPageHelp.Name = "RibbonPageHelp"
            RibbonDefaultPageCategory.Pages.Add(RibbonPageHelp)
            RibbonPageHelp.Caption = QuataVik.Core.Resources.Help

            ' The online group links are added with default styles and no link variable. Each uses
            ' whatever glyphs its item has, and some of those items set only LargeGlyph.
            RibbonPageGroupQuatavikOnline = New RibbonPageGroup()
            RibbonPageHelp.Groups.Add(RibbonPageGroupQuatavikOnline)
            With RibbonPageGroupQuatavikOnline
                .Caption = If(SettingsHelper.Localization = Localizations.Armenia, QuataVik.Core.Resources.QuatavikOnline, QuataVik.Core.Resources.TelneTorwareOnline)
                .AllowCollapse = False
                .Name = "RibbonPageGroupQuatavikOnline"
                .ItemLinks.Add(BarButtonKB.CreateLink())
                .ItemLinks.Add(BarButtonOnlineSupport.CreateLink())
                .ItemLinks.Add(BarButtonWebDownload.CreateLink())
                .ItemLinks.Add(BarButtonWebSite.CreateLink())
                .ItemLinks.Add(BarButtonYouTube.CreateLink())
                .ItemLinks.Add(BarButtonCheckForUpdate.CreateLink())
                .ItemLinks.Add(BarButtonCheckOnlineServices.CreateLink())
            End With

            ' Help and About make up the last group of the last page added to the default
            ' category.
            RibbonPageGroupHelp = New RibbonPageGroup()
            RibbonPageHelp.Groups.Add(RibbonPageGroupHelp)
            With RibbonPageGroupHelp
                .Caption = QuataVik.Core.Resources.Help
                .AllowCollapse = False
                .Name = "RibbonPageGroupHelp"
                .ItemLinks.Add(BarButtonHelp.CreateLink())
                .ItemLinks.Add(BarButtonAbout.CreateLink())
            End With
        End With
        ' The ribbon is added after the status bar pieces but before LayoutManager, which has to
        ' be the final child.
        dockPanel.Children.Add(Ribbon)
#End Region

        ' Docking starts from MainGroup as the layout root. The navigator tabs come first and the
        ' document tabs second, plus one auto-hide group on the left.
        LayoutManager = New DockLayoutManager()
        With LayoutManager
            ' Adorner mode draws floating panels inside the window rather than as separate
            ' top-level windows.
            .FloatingMode = FloatingMode.Adorner
            ' ImmediatelyRemove takes a closed panel out of the layout rather than keeping it
            ' hidden. MainGroup, NavigatorGroup and DocGroupPanels repeat this setting, while
            ' AutoHideLeft uses Default.
            .ClosingBehavior = ClosingBehavior.ImmediatelyRemove
            Me.MainGroup = New LayoutGroup() With {.AllowDrop = True, .ClosingBehavior = ClosingBehavior.ImmediatelyRemove}
            .LayoutRoot = MainGroup
            Me.NavigatorGroup = New TabbedGroup() With {.AllowDrop = False, .ClosingBehavior = ClosingBehavior.ImmediatelyRemove}
            ' MainGroup is still empty here, so inserting at index 0 gives the same result as Add.
            ' The navigator then ends up first, and DocGroupPanels, added below, second.
            MainGroup.Items.Insert(0, NavigatorGroup)
            DocGroupPanels = New DocumentGroup()
            With DocGroupPanels
                .Name = "MyDocumentGroup"
                .TabHeaderLayoutType = TabHeaderLayoutType.Scroll
                .CaptionAlignMode = CaptionAlignMode.Default
                ' A star width of 1 lets the document area take the space the navigator does not
                ' use.
                .ItemWidth = New GridLength(1, GridUnitType.Star)
                .ClosePageButtonShowMode = ClosePageButtonShowMode.InAllTabPageHeaders
                ' A tab is shown even when only one document is open, so its close button stays
                ' reachable.
                .ShowTabForSinglePage = True
                ' With False, DocGroupPanels stays in the layout after its last tab is closed. New
                ' documents can therefore always be added to this same group.
                .DestroyOnClosingChildren = False
                .MDIStyle = MDIStyle.Tabbed
                .ClosingBehavior = ClosingBehavior.ImmediatelyRemove
            End With
            MainGroup.Items.Add(DocGroupPanels)
            ' AutoHideLeft docks on the left edge. It is added to AutoHideGroups, not to
            ' MainGroup, so it does not take part in the MainGroup layout with the navigator and
            ' documents.
            Me.AutoHideLeft = New AutoHideGroup() With {.DockType = Dock.Left, .Name = "AutoHideLeft", .ClosingBehavior = ClosingBehavior.Default}
            .AutoHideGroups.Add(AutoHideLeft)
        End With
        ' This must stay the last child of dockPanel. DockPanel's last child fills the remaining
        ' space by default, and the docking area relies on that to take everything between the
        ' ribbon and the status bar.
        dockPanel.Children.Add(LayoutManager)

        ' The docking tree goes inside BarManager so the bar items and their gestures live in the
        ' same tree as the panels. The manager then becomes the window content last, after
        ' everything under it is built.
        BarManager.Child = dockPanel
        ' Setting Content last means the window's visual tree is created in one step, with the
        ' ribbon, status bar and docking area already in place.
        Me.Content = BarManager

        ' The find info is shared through ModPrint. Creating a window replaces any earlier
        ' instance.
        ModPrint.gFindInfo = New AsFindInfo()
        ' This list holds panel types, not instances, and is created fresh for each window.
        PanelsForClosing = New List(Of Type)()
        With PanelsForClosing
            ' The list holds four panel types: data view, report viewer, spreadsheet and tree
            ' view. Code that closes panels can match a panel's type against these entries.
            .Add(GetType(DataViewPanel))
            .Add(GetType(AsReportViewer))
            .Add(GetType(AsSpreadSheet))
            .Add(GetType(TreeViewPanel))
        End With
        ' There is no backup window at startup, so code using AutoBackupWindow has to handle
        ' Nothing.
        AutoBackupWindow = Nothing
    End Sub

End Class
