' Builds the whole shell of a document-editing window, generic over a PersistableObject type,
' entirely in code inside the constructor. Every command is created once as a bar item and
' registered with a single BarManager. Links to those items, made with CreateLink, are then placed
' in the quick-access toolbar, the ribbon pages, the application menu and the status bar, so one
' item can appear in several places. The ribbon, status bar and an empty LayoutControl for the
' document body are docked into a DockPanel, which the BarManager wraps and which becomes the
' window content. Items must exist before their links are made, and the RS.GE items exist only
' under one localization/system-type condition that is tested three times.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Editors.Settings
Imports DevExpress.Xpf.Ribbon

Partial Public MustInherit Class PODocumentWindow(Of T As PersistableObject)
    Inherits DXRibbonWindow

    ''' <summary>
    ''' A derived window's constructor body runs after this one, so it finds the ribbon, status bar
    ''' and LayoutControl already built and can add to them.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ' Start state: the first activation is still pending, the window is not a dialog,
        ' RegistryKey is empty, ForceClose is off, the ribbon toolbar sits above and the ribbon
        ' starts minimized, and no settings restore is in progress.
        FirstActivation = True
        isDialog = False
        RegistryKey = ""
        ForceClose = False
        mRibbonToolbarShowAbove = True
        mRibbonIsMinimized = True
        mRestoringSettings = False
        ' The window starts 651 wide with a floor of 100 high. SizeToContent.Manual keeps WPF from
        ' resizing the window to fit the ribbon and layout content, so these explicit sizes hold.
        MinHeight = 100
        Width = 651
        dvpID = -1
        SizeToContent = SizeToContent.Manual
        ' The manager must exist before any item, because each item is added to BarManager.Items
        ' right after it is built. With all three customization flags off, users cannot rearrange,
        ' add or hide items, so the layout built below stays fixed.
        Me.BarManager = New BarManager
        ' Screen tips show each item's KeyGesture, so the shortcuts set below (Ctrl+S, Ctrl+Enter,
        ' Escape, F1 and others) are visible on hover.
        BarManager.ShowShortcutInScreenTips = True
        BarManager.AllowCustomization = False
        BarManager.AllowHotCustomization = False
        BarManager.AllowQuickCustomization = False

        ' Each button follows one pattern: a caption, an optional shortcut, a 16-pixel glyph for
        ' small links and a 32-pixel glyph for large ribbon links.
        BarButtonSave = New BarButtonItem
        With BarButtonSave
            .Content = "Save"
            .KeyGesture = New KeyGesture(Key.S, ModifierKeys.Control)
            .Glyph = Settings.GetImage("save_16.png", False, "")
            .LargeGlyph = Settings.GetImage("save_32.png", False, "")
        End With
        BarManager.Items.Add(BarButtonSave)

        BarButtonSaveAndClose = New BarButtonItem
        With BarButtonSaveAndClose
            .Content = "Save and Close"
            ' Ctrl+Enter triggers Save and Close.
            .KeyGesture = New KeyGesture(Key.Return, ModifierKeys.Control)
            .Glyph = Settings.GetImage("save_close_16.png", False, "")
            .LargeGlyph = Settings.GetImage("save_close_32.png", False, "")
        End With
        BarManager.Items.Add(BarButtonSaveAndClose)

        BarButtonSaveAndNew = New BarButtonItem
        With BarButtonSaveAndNew
            .Content = "Save and New"
            ' Ctrl+K triggers Save and New.
            .KeyGesture = New KeyGesture(Key.K, ModifierKeys.Control)
            ' The high-quality bitmap scaling mode is an attached property set on this item alone;
            ' the other items keep the default scaling.
            System.Windows.Media.RenderOptions.SetBitmapScalingMode(BarButtonSaveAndNew, System.Windows.Media.BitmapScalingMode.HighQuality)
            .Glyph = Settings.GetImage("save_new_16.png", False, "")
            .LargeGlyph = Settings.GetImage("save_new_32.png", False, "")
        End With
        BarManager.Items.Add(BarButtonSaveAndNew)

        BarButtonClose = New BarButtonItem
        With BarButtonClose
            .Content = "Close"
            ' Close is the only item built here that gets a Name. Its shortcut is plain Escape,
            ' with no modifier.
            .Name = "BarButtonClose"
            .KeyGesture = New KeyGesture(Key.Escape)
            .Glyph = Settings.GetImage("close_16.png", False, "")
            .LargeGlyph = Settings.GetImage("close_32.png", False, "")
        End With
        BarManager.Items.Add(BarButtonClose)

        ' A static status item with no content set here. It is at least 150 wide, grows with its
        ' content and centres it. It is placed on the left side of the status bar.
        StatusBarCurrentRow = New BarStaticItem
        With StatusBarCurrentRow
            .ItemMinWidth = 150
            .AutoSizeMode = BarItemAutoSizeMode.Content
            .ContentAlignment = HorizontalAlignment.Center
        End With
        BarManager.Items.Add(StatusBarCurrentRow)

        ' Same sizing as the current-row item, but it is linked on the right side of the status
        ' bar.
        StatusBarDocumentState = New BarStaticItem
        With StatusBarDocumentState
            .ItemMinWidth = 150
            .AutoSizeMode = BarItemAutoSizeMode.Content
            .ContentAlignment = HorizontalAlignment.Center
        End With
        BarManager.Items.Add(StatusBarDocumentState)

        BarButtonPrint = New BarButtonItem
        With BarButtonPrint
            .Content = "Print"
            .KeyGesture = New KeyGesture(Key.P, ModifierKeys.Control)
            .Glyph = Settings.GetImage("print_16.png", False, "")
            .LargeGlyph = Settings.GetImage("print_32.png", False, "")
        End With
        BarManager.Items.Add(BarButtonPrint)

        BarButtonPrintPreview = New BarButtonItem
        With BarButtonPrintPreview
            .Content = "Print Preview"
            ' Print Preview uses F5. Export to Word and Export to Excel below use Ctrl+F7 and
            ' Ctrl+F8.
            .KeyGesture = New KeyGesture(Key.F5)
            .Glyph = Settings.GetImage("doc_preview_16.png", False, "")
            .LargeGlyph = Settings.GetImage("doc_preview_32.png", False, "")
        End With
        BarManager.Items.Add(BarButtonPrintPreview)

        BarButtonWord = New BarButtonItem
        With BarButtonWord
            .Content = "Export to Word"
            .KeyGesture = New KeyGesture(Key.F7, ModifierKeys.Control)
            .Glyph = Settings.GetImage("doc_export_word_16.png", False, "")
            .LargeGlyph = Settings.GetImage("doc_export_word_32.png", False, "")
        End With
        BarManager.Items.Add(BarButtonWord)

        BarButtonExcel = New BarButtonItem
        With BarButtonExcel
            .Content = "Export to Excel"
            .KeyGesture = New KeyGesture(Key.F8, ModifierKeys.Control)
            .Glyph = Settings.GetImage("doc_export_excel_16.png", False, "")
            .LargeGlyph = Settings.GetImage("doc_export_excel_32.png", False, "")
        End With
        BarManager.Items.Add(BarButtonExcel)

        BarButtonDraft = New BarButtonItem
        With BarButtonDraft
            .Content = "Draft"
            ' Draft needs Ctrl+Shift+D. The two modifier flags are combined with Or.
            .KeyGesture = New KeyGesture(Key.D, ModifierKeys.Control Or ModifierKeys.Shift)
            .Glyph = Settings.GetImage("draft_16.png", False, "")
            .LargeGlyph = Settings.GetImage("draft_32.png", False, "")
        End With
        BarManager.Items.Add(BarButtonDraft)

        ' Reload and Export to XML have no shortcut. Reload appears only in the Home page's Save
        ' group, not in the quick-access toolbar.
        BarButtonReload = New BarButtonItem
        With BarButtonReload
            .Content = "Reload"
            .Glyph = Settings.GetImage("Reload_16.png", False, "")
            .LargeGlyph = Settings.GetImage("Reload_32.png", False, "")
        End With
        BarManager.Items.Add(BarButtonReload)

        ' The Dialog and Row check items share GroupIndex 1, so DevExpress treats them as a radio
        ' pair: checking one unchecks the other. Neither is checked here.
        BarCheckDialogMode = New BarCheckItem
        With BarCheckDialogMode
            .Content = "Dialog"
            .GroupIndex = 1
            .Glyph = Settings.GetImage("Dialog_16.png", False, "")
            .LargeGlyph = Settings.GetImage("Dialog_32.png", False, "")
        End With
        BarManager.Items.Add(BarCheckDialogMode)

        BarCheckGridRowMode = New BarCheckItem
        With BarCheckGridRowMode
            .Content = "Row"
            .GroupIndex = 1
            .Glyph = Settings.GetImage("Grid_row_16.png", False, "")
            .LargeGlyph = Settings.GetImage("Grid_row_32.png", False, "")
        End With
        BarManager.Items.Add(BarCheckGridRowMode)

        ' Help uses F1. Its link goes in the page header area beside the tabs, not inside any
        ' page.
        BarButtonHelp = New BarButtonItem
        With BarButtonHelp
            .Content = "Help"
            .KeyGesture = New KeyGesture(Key.F1)
            .Glyph = Settings.GetImage("help_16.png", False, "")
            .LargeGlyph = Settings.GetImage("help_32.png", False, "")
        End With
        BarManager.Items.Add(BarButtonHelp)

        BarButtonExportXML = New BarButtonItem
        With BarButtonExportXML
            .Content = "Export to XML"
            .Glyph = Settings.GetImage("doc_export_xml_16.png", False, "")
            .LargeGlyph = Settings.GetImage("doc_export_xml_32.png", False, "")
        End With
        BarManager.Items.Add(BarButtonExportXML)

        'RS.GE
        If SettingsHelper.Localization = Localizations.Georgia OrElse SettingsHelper.SystemType = SystemTypes.ZigzagShop Then
            ' Both RS logo images are loaded once and shared by all six RS buttons and the RS.GE
            ' drop-down.
            Dim imageRSGe16 As ImageSource = Settings.GetImage("RS_Logo_16.png", False, "")
            Dim imageRSGe32 As ImageSource = Settings.GetImage("RS_Logo_32.png", False, "")
            ' These items exist only under Georgian localization or the ZigzagShop system type;
            ' otherwise every RS field stays Nothing. The same condition is repeated before the
            ' toolbar link and the RS page below and must stay identical, or
            ' BarItemRSGE.CreateLink runs on Nothing and throws.
            BarButtonRSActivateWayBill = New BarButtonItem
            With BarButtonRSActivateWayBill
                .Content = "RSActivateWayBill"
                .Glyph = imageRSGe16
                .LargeGlyph = imageRSGe32
            End With
            BarManager.Items.Add(BarButtonRSActivateWayBill)
            BarButtonRSCorrectWayBill = New BarButtonItem
            With BarButtonRSCorrectWayBill
                .Content = "RSCorrectWayBill"
                .Glyph = imageRSGe16
                .LargeGlyph = imageRSGe32
            End With
            BarManager.Items.Add(BarButtonRSCorrectWayBill)
            BarButtonRSCloseWayBill = New BarButtonItem
            With BarButtonRSCloseWayBill
                .Content = "RSCloseWayBill"
                .Glyph = imageRSGe16
                .LargeGlyph = imageRSGe32
            End With
            BarManager.Items.Add(BarButtonRSCloseWayBill)
            BarButtonRSCreateInvoice = New BarButtonItem
            With BarButtonRSCreateInvoice
                .Content = "RSCreateInvoice"
                .Glyph = imageRSGe16
                .LargeGlyph = imageRSGe32
            End With
            BarManager.Items.Add(BarButtonRSCreateInvoice)
            BarButtonRSCorrectInvoice = New BarButtonItem
            With BarButtonRSCorrectInvoice
                .Content = "RSCorrectInvoice"
                .Glyph = imageRSGe16
                .LargeGlyph = imageRSGe32
            End With
            BarManager.Items.Add(BarButtonRSCorrectInvoice)
            BarButtonRSSendInvoice = New BarButtonItem
            With BarButtonRSSendInvoice
                .Content = "RSSendInvoice"
                .Glyph = imageRSGe16
                .LargeGlyph = imageRSGe32
            End With
            BarManager.Items.Add(BarButtonRSSendInvoice)

            ' A drop-down that holds three waybill links, a separator, then three invoice links,
            ' in that order. Each link gets MergeType Replace, which sets how it behaves when this
            ' bar content is merged with another bar.
            BarItemRSGE = New BarSubItem
            With BarItemRSGE
                .Content = "RS.GE"
                ' One local variable is reused for all three waybill links; the invoice links
                ' below reuse another.
                Dim barItemRSGE_WayBill = BarButtonRSActivateWayBill.CreateLink
                barItemRSGE_WayBill.MergeType = BarItemMergeType.Replace
                .ItemLinks.Add(barItemRSGE_WayBill)
                barItemRSGE_WayBill = BarButtonRSCorrectWayBill.CreateLink
                barItemRSGE_WayBill.MergeType = BarItemMergeType.Replace
                .ItemLinks.Add(barItemRSGE_WayBill)
                barItemRSGE_WayBill = BarButtonRSCloseWayBill.CreateLink
                barItemRSGE_WayBill.MergeType = BarItemMergeType.Replace
                .ItemLinks.Add(barItemRSGE_WayBill)
                Dim separatorRSGe = New BarItemLinkSeparator
                .ItemLinks.Add(separatorRSGe)
                Dim invoiceLink = BarButtonRSCreateInvoice.CreateLink
                invoiceLink.MergeType = BarItemMergeType.Replace
                .ItemLinks.Add(invoiceLink)
                invoiceLink = BarButtonRSCorrectInvoice.CreateLink
                invoiceLink.MergeType = BarItemMergeType.Replace
                .ItemLinks.Add(invoiceLink)
                invoiceLink = BarButtonRSSendInvoice.CreateLink
                invoiceLink.MergeType = BarItemMergeType.Replace
                .ItemLinks.Add(invoiceLink)
                .Glyph = imageRSGe16
                .LargeGlyph = imageRSGe32
            End With
            BarManager.Items.Add(BarItemRSGE)
        End If

        ' Unlike the RS items, the three attachment buttons and their drop-down are always
        ' created, whatever the localization or system type.
        BarButtonAttachmentFiles = New BarButtonItem
        With BarButtonAttachmentFiles
            .Content = "AttachmentFiles"
            .Glyph = Settings.GetImage("attach_file_16.png", False, "")
            .LargeGlyph = Settings.GetImage("attach_file_32.png", False, "")
        End With
        BarManager.Items.Add(BarButtonAttachmentFiles)

        BarButtonAttachmentLinks = New BarButtonItem
        With BarButtonAttachmentLinks
            .Content = "AttachmentLinks"
            .Glyph = Settings.GetImage("attach_link_16.png", False, "")
            .LargeGlyph = Settings.GetImage("attach_link_32.png", False, "")
        End With
        BarManager.Items.Add(BarButtonAttachmentLinks)

        BarButtonAttachmentDocs = New BarButtonItem
        With BarButtonAttachmentDocs
            .Content = "AttachmentDocs"
            .Glyph = Settings.GetImage("attach_document_link_16.png", False, "")
            .LargeGlyph = Settings.GetImage("attach_document_link_32.png", False, "")
        End With
        BarManager.Items.Add(BarButtonAttachmentDocs)

        BarItemAttachments = New BarSubItem
        With BarItemAttachments
            ' The caption comes from a resource format string with "..." in place of {0}. If the
            ' resource has no {0}, the ellipsis is dropped. If it has a {1} or higher placeholder,
            ' String.Format throws a FormatException and the constructor fails.
            .Content = String.Format(QuataVik.Core.Resources.Attachments, "...")
            Dim barItemAttach = BarButtonAttachmentFiles.CreateLink
            barItemAttach.MergeType = BarItemMergeType.Replace
            .ItemLinks.Add(barItemAttach)
            barItemAttach = BarButtonAttachmentLinks.CreateLink
            barItemAttach.MergeType = BarItemMergeType.Replace
            .ItemLinks.Add(barItemAttach)
            barItemAttach = BarButtonAttachmentDocs.CreateLink
            barItemAttach.MergeType = BarItemMergeType.Replace
            .ItemLinks.Add(barItemAttach)
            .Glyph = Settings.GetImage("attach_16.png", False, "")
            .LargeGlyph = Settings.GetImage("attach_32.png", False, "")
        End With
        BarManager.Items.Add(BarItemAttachments)

        ' An editor item that hosts a combo box. The settings object is kept in
        ' CurrentTemplateComboEdit and also assigned as EditSettings, so the combo can be
        ' configured after the item is added: both refer to the same object.
        BarEditCurrentTemplate = New BarEditItem
        With BarEditCurrentTemplate
            .EditWidth = 200
            ' Focusable is off on both the item and its combo settings, so picking a template does
            ' not take keyboard focus.
            .Focusable = False
            .EditHeight = 60
            CurrentTemplateComboEdit = New ComboBoxEditSettings
            .EditSettings = CurrentTemplateComboEdit
        End With
        BarManager.Items.Add(BarEditCurrentTemplate)
        With CurrentTemplateComboEdit
            ' The popup is capped at 250 high and the text is not typed, only chosen from the
            ' list.
            .PopupMaxHeight = 250
            .IsTextEditable = False
            .Focusable = False
            .ApplyItemTemplateToSelectedItem = True
            ' The template is found by a component resource key typed on IDocumentWindow.
            ' FindResource throws if the key is missing, and DirectCast throws if the resource is
            ' not a DataTemplate. Either way the window cannot be built.
            ' ApplyItemTemplateToSelectedItem makes the chosen entry render with the same template
            ' as the list rows.
            .ItemTemplate = DirectCast(FindResource(New ComponentResourceKey(GetType(IDocumentWindow), "CurrentTemplateComboTemplate")), DataTemplate)
        End With

        ' Child order matters: ribbon docked top, status bar docked bottom, and the LayoutControl
        ' added last. DockPanel's default LastChildFill lets that last child take the remaining
        ' space.
        Dim mainDockPanel = New DockPanel With {.UseLayoutRounding = True}

        ' The ribbon uses Office 2010 style, cannot be customized, and IsTabStop False keeps it
        ' out of the Tab order.
        Ribbon = New DevExpress.Xpf.Ribbon.RibbonControl
        With Ribbon
            DockPanel.SetDock(Ribbon, Dock.Top)
            .RibbonStyle = DevExpress.Xpf.Ribbon.RibbonStyle.Office2010
            .UseLayoutRounding = True
            .AllowCustomization = False
            .IsTabStop = False
            ' The application menu holds only the Close link, with a 200-wide right pane.
            Dim appMenu As New DevExpress.Xpf.Ribbon.ApplicationMenu
            .ApplicationMenu = appMenu
            appMenu.RightPaneWidth = 200
            appMenu.ItemLinks.Add(BarButtonClose.CreateLink)
            ' The quick-access toolbar order is Save, Save and Close, Save and New, Draft, Print
            ' Preview, then RS.GE when its condition holds, then Attachments.
            .ToolbarItemLinks.Add(BarButtonSave.CreateLink)
            .ToolbarItemLinks.Add(BarButtonSaveAndClose.CreateLink)
            .ToolbarItemLinks.Add(BarButtonSaveAndNew.CreateLink)
            .ToolbarItemLinks.Add(BarButtonDraft.CreateLink)
            .ToolbarItemLinks.Add(BarButtonPrintPreview.CreateLink)
            ' This test must match the one that created BarItemRSGE.
            If SettingsHelper.Localization = Localizations.Georgia OrElse SettingsHelper.SystemType = SystemTypes.ZigzagShop Then
                .ToolbarItemLinks.Add(BarItemRSGE.CreateLink)
            End If
            .ToolbarItemLinks.Add(BarItemAttachments.CreateLink)

            'Ribbon page categories
            Dim defaultCategory As New RibbonDefaultPageCategory
            .Categories.Add(defaultCategory)

            'Ribbon base page
            RibbonPageHome = New RibbonPage
            defaultCategory.Pages.Add(RibbonPageHome)
            With RibbonPageHome
                ' Home groups, in order: Save, Print, Export, Print Template, Grid mode.
                .Caption = "Home"

                'Save Group
                RibbonPageSave = New RibbonPageGroup
                .Groups.Add(RibbonPageSave)
                With RibbonPageSave
                    .Caption = "Save"
                    .ItemLinks.Add(BarButtonSave.CreateLink)
                    .ItemLinks.Add(BarButtonSaveAndClose.CreateLink)
                    .ItemLinks.Add(BarButtonSaveAndNew.CreateLink)
                    .ItemLinks.Add(BarButtonDraft.CreateLink)
                    .ItemLinks.Add(BarButtonReload.CreateLink)
                End With

                'Print Group
                RibbonPagePrint = New RibbonPageGroup
                .Groups.Add(RibbonPagePrint)
                With RibbonPagePrint
                    .Caption = "Print"
                    .ItemLinks.Add(BarButtonPrint.CreateLink)
                    .ItemLinks.Add(BarButtonPrintPreview.CreateLink)

                End With

                'Export Group
                RibbonPageExport = New RibbonPageGroup
                .Groups.Add(RibbonPageExport)
                With RibbonPageExport
                    .Caption = "Export"
                    .ItemLinks.Add(BarButtonExcel.CreateLink)
                    .ItemLinks.Add(BarButtonWord.CreateLink)
                    .ItemLinks.Add(BarButtonExportXML.CreateLink())
                End With

                'Print template
                RibbonPagePrintTemplate = New RibbonPageGroup With {.Caption = "Print Template"}
                .Groups.Add(RibbonPagePrintTemplate)
                Dim itemLink = BarEditCurrentTemplate.CreateLink
                itemLink.RibbonStyle = RibbonItemStyles.Large
                RibbonPagePrintTemplate.ItemLinks.Add(itemLink)

                'Grid Settings Group
                RibbonPageGridSettings = New RibbonPageGroup
                .Groups.Add(RibbonPageGridSettings)
                With RibbonPageGridSettings
                    .Caption = "Grid mode"
                    .ItemLinks.Add(BarCheckDialogMode.CreateLink)
                    .ItemLinks.Add(BarCheckGridRowMode.CreateLink)
                End With

            End With

            ' Help sits among the page header links, so it stays reachable on every tab.
            .PageHeaderItemLinks.Add(BarButtonHelp.CreateLink)

            'RS.GE
            If SettingsHelper.Localization = Localizations.Georgia OrElse SettingsHelper.SystemType = SystemTypes.ZigzagShop Then
                ' The RS page gets no Caption here. It holds a waybill group and an invoice group
                ' that mirror the RS.GE drop-down without its separator.
                RibbonRSGeorgian = New RibbonPage
                defaultCategory.Pages.Add(RibbonRSGeorgian)
                'RSWayBill Group
                RibbonRSWayBill = New RibbonPageGroup
                RibbonRSGeorgian.Groups.Add(RibbonRSWayBill)
                With RibbonRSWayBill
                    .Caption = "RSWayBill"
                    .ItemLinks.Add(BarButtonRSActivateWayBill.CreateLink)
                    .ItemLinks.Add(BarButtonRSCorrectWayBill.CreateLink)
                    .ItemLinks.Add(BarButtonRSCloseWayBill.CreateLink)
                End With
                'RSInvoice Group
                RibbonRSInvoice = New RibbonPageGroup
                RibbonRSGeorgian.Groups.Add(RibbonRSInvoice)
                With RibbonRSInvoice
                    .Caption = "RSInvoice"
                    .ItemLinks.Add(BarButtonRSCreateInvoice.CreateLink)
                    .ItemLinks.Add(BarButtonRSCorrectInvoice.CreateLink)
                    .ItemLinks.Add(BarButtonRSSendInvoice.CreateLink)
                End With
            End If

            'Attachments tab
            RibbonAttachmentPage = New RibbonPage
            defaultCategory.Pages.Add(RibbonAttachmentPage)
            RibbonAttachmentPageGroup = New RibbonPageGroup
            RibbonAttachmentPage.Groups.Add(RibbonAttachmentPageGroup)
            With RibbonAttachmentPageGroup
                .Caption = "Attachments"
                .ItemLinks.Add(BarButtonAttachmentFiles.CreateLink)
                .ItemLinks.Add(BarButtonAttachmentLinks.CreateLink)
                .ItemLinks.Add(BarButtonAttachmentDocs.CreateLink)
            End With
        End With
        mainDockPanel.Children.Add(Ribbon)

        ' The current-row item goes on the left of the status bar and the document-state item on
        ' the right.
        RibbonStatusBar = New RibbonStatusBarControl
        With RibbonStatusBar
            DockPanel.SetDock(RibbonStatusBar, Dock.Bottom)
            .LeftItemLinks.Add(StatusBarCurrentRow.CreateLink)
            .RightItemLinks.Add(StatusBarDocumentState.CreateLink)
        End With
        mainDockPanel.Children.Add(RibbonStatusBar)

        ' Vertical orientation stacks the layout items top to bottom. The control starts empty and
        ' holds the document body.
        Me.LayoutControl = New DevExpress.Xpf.LayoutControl.LayoutControl With {.Orientation = Orientation.Vertical}
        mainDockPanel.Children.Add(Me.LayoutControl)

        ' The manager wraps the whole visual tree, so every ribbon and status bar link inside it
        ' sits under the manager that owns its items. The manager, not the DockPanel, becomes the
        ' window content.
        BarManager.Child = mainDockPanel
        Me.Content = BarManager

        ' Fonts are applied last, after the full tree has been built and attached to the window.
        Settings.SetFonts(Me)

        ' A notifier watches IsChangedProperty on this window and calls isChangedChanged on every
        ' change. It is wired last, so the handler never runs before the ribbon and status bar
        ' exist.
        IsChangedNotifier = New PropertyChangeNotifier(Me, IsChangedProperty)
        AddHandler IsChangedNotifier.ValueChanged, AddressOf isChangedChanged
    End Sub

End Class
