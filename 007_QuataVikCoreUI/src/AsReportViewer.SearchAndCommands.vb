' Builds a report viewer panel whose constructor labels the ribbon and search panel, turns toolbar
' buttons into quick-access links and sends every bar item's click to one dispatcher. That
' dispatcher, HandleButtonClick, picks an action by the clicked item's Name, and SetBarStates
' enables or disables those same items from the report's permission checks. The find panel writes
' its options and a history into the shared ModPrint.gFindInfo and then searches the host's
' current viewer. InitReport creates the documents and row-tracking state, ClearAll resets that
' state for a new fill, and ReDrawActivePage refills the visible rows while keeping the view in
' place.
Imports QuataVik.Core.UI.Common.Enums
Imports QuataVik.Core.UI.Interfaces
Imports DevExpress.Xpf.Printing
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Docking
Imports b2bClient.V2
Imports Gibraltar.Agent
Imports b2bClient
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.ComponentModel

Partial Public Class AsReportViewer
    Inherits DocumentPanel


    ''' <summary>
    ''' Takes the report to show, which the Report property then exposes read-only; the XAML parts
    ''' must exist first, so InitializeComponent has to run before any caption or handler below.
    ''' </summary>
    Public Sub New(ByVal rep As AsReport)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.FloatOnDoubleClick = False
        Me.AllowDrag = True
        ' Marks the viewer as not yet filled; ClearAll resets this flag in the same way.
        FirstFillDone = False
        MyReport = rep
        RibbonPageHome.Caption = Core.Resources.Home
        RibbonPageData.Caption = Core.Resources.DataView
        RibbonPageGroupDocument.Caption = Core.Resources.Documents
        RibbonPageGroupRecords.Caption = Core.Resources.Records
        RibbonPageGroupDataView.Caption = Core.Resources.DataView
        RibbonPageGroupView.Caption = Core.Resources.Face
        RibbonPageGroupExport.Caption = Core.Resources.Export
        RibbonPageExport.Caption = Core.Resources.Export
        RibbonPagePrint.Caption = Core.Resources.Print
        RibbonPageHelp.Caption = Core.Resources.Help
        RibbonPageGroupHelp.Caption = Core.Resources.Help
        BarButtonHelp.Content = Core.Resources.Help
        ' Bar item titles and images come from Settings, not from the XAML.
        Settings.LoadBarItemsTitles(BarManager)
        Settings.SetCoreImages(BarManager)
        Settings.SetCoreImages(RibbonPageHome)
        Settings.SetCoreImages(RibbonPageData)
        SearchPanel.ShowCaption = True
        SearchPanel.Caption = Core.Resources.Find
        SearchPanel.AllowFloat = False
        SearchPanel.AllowSizing = False
        btnFindNext.Content = Core.Resources.FindNext
        chkSearchUp.Content = Core.Resources.SearchUp
        chkIgnoreCase.Content = Core.Resources.IgnoreCase
        chkMatchWholeWord.Content = Core.Resources.FindWholeWord

        ' Only items in BarManager.Items at this moment get the click handler, so a bar item added
        ' later is not routed to HandleButtonClick unless it is wired separately.
        For Each bb As BarItem In BarManager.Items
            AddHandler bb.ItemClick, AddressOf HandleButtonClick
        Next
        ' FindResource throws if no "ColorsItem" resource is in scope, which would abort
        ' construction.
        cmdColors.ContentTemplate = CType(FindResource("ColorsItem"), DataTemplate)

        ' These links are kept in fields, not just added to the toolbar, so other code can refer
        ' to the same quick-access entries.
        AddFunction = bDataViewAdd.CreateLink()
        EditFunction = bDataViewEdit.CreateLink()
        DeleteFunction = bDataViewDelete.CreateLink()
        CreateCopyFunction = bDataViewCreateCopy.CreateLink()
        PreviewFunction = bDataViewDocument.CreateLink()
        RibbonControl.ToolbarItemLinks.Add(AddFunction)
        RibbonControl.ToolbarItemLinks.Add(EditFunction)
        RibbonControl.ToolbarItemLinks.Add(DeleteFunction)
        RibbonControl.ToolbarItemLinks.Add(CreateCopyFunction)
        RibbonControl.ToolbarItemLinks.Add(bShowDataViewDialog.CreateLink())
        RibbonControl.ToolbarItemLinks.Add(bRefreshDataView.CreateLink())
        RibbonControl.ToolbarItemLinks.Add(bExportToExcel.CreateLink())
        RibbonControl.ToolbarItemLinks.Add(bPrintPreview.CreateLink())
        RibbonControl.ToolbarItemLinks.Add(bPrint.CreateLink())
        RibbonControl.ToolbarItemLinks.Add(bExportDocumentExcel.CreateLink())
        ' Under InternetTradeAdmin no history link is created and DocumentHistoryFunction stays Nothing, so
        ' any reader of that field must allow for Nothing. SetBarStates also hides the button.
        If SettingsHelper.SystemType = SystemTypes.InternetTradeAdmin Then
            DocumentHistoryFunction = Nothing
        Else
            DocumentHistoryFunction = bDocumentHistory.CreateLink()
            RibbonControl.ToolbarItemLinks.Add(DocumentHistoryFunction)
            If SettingsHelper.SystemType = SystemTypes.MarketPlace Then
                ' Only MarketPlace systems get this fixed selection colour; the branch sits inside
                ' Else, so InternetTradeAdmin never reaches it.
                scV.SelectionBrush = New BrushConverter().ConvertFrom("#DEF0E0")
            End If
        End If
        ' Header, footer and body each get their own double-click handler.
        AddHandler scVHeader.PreviewMouseDoubleClick, AddressOf scVHeader_PreviewMouseDoubleClick
        AddHandler scVFooter.PreviewMouseDoubleClick, AddressOf scVfooter_PreviewMouseDoubleClick
        AddHandler scV.PreviewMouseDoubleClick, AddressOf DoubleClickRow

        Try
            ' Any failure while reading the user's spreadsheet-mode setting is caught and treated
            ' as mode off, so construction does not fail on it.
            IsSPreadSheetMode = Settings.HostingEnvironment.BOS.CoreParams.SpreadsheetMode(Settings.HostingEnvironment.BOS.UserId)
        Catch ex As Exception
            IsSPreadSheetMode = False
        End Try

    End Sub

    Public ReadOnly Property Report As AsReport
        Get
            Return Me.MyReport
        End Get
    End Property


    Private Sub SearchPanel_Initialized(sender As Object, e As EventArgs) Handles SearchPanel.Initialized
        ' Restores the search history and options saved in ModPrint.gFindInfo, so a new viewer
        ' starts with the last search settings; search direction is not restored.
        CmbFindText.ItemsSource = ModPrint.gFindInfo.History
        chkMatchWholeWord.IsChecked = ModPrint.gFindInfo.WholeWord
        chkIgnoreCase.IsChecked = ModPrint.gFindInfo.IgnoreCase
        Keyboard.Focus(CmbFindText)
    End Sub

    Private Sub SearchPanel_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles SearchPanel.PreviewKeyDown
        ' Enter with no modifiers runs the search; Escape with no modifiers hides the panel and
        ' returns activation to the report; every other key passes through unhandled.
        If Keyboard.Modifiers = ModifierKeys.None AndAlso e.Key = Key.Enter Then
            SearchTextInreport()
            e.Handled = True
        ElseIf Keyboard.Modifiers = ModifierKeys.None AndAlso (e.Key = Key.Escape) Then
            SearchPanel.Visibility = Visibility.Collapsed
            MainReportPanel.IsActive = True
            e.Handled = True
        Else
            e.Handled = False
        End If
    End Sub


    Private Sub btnFind_Click(sender As Object, e As RoutedEventArgs) Handles btnFindNext.Click
        SearchTextInreport()
        e.Handled = True
    End Sub

    Private Sub SearchTextInreport()
        ' Blank or whitespace-only text is not stored. New text goes to the front, and once the
        ' list exceeds 50 entries the last one is dropped, e.g. a 51st distinct term pushes out
        ' the oldest. The duplicate check uses the untrimmed text while Pattern is trimmed, so
        ' "abc " and "abc" become two history entries.
        If Trim(CmbFindText.Text) <> "" AndAlso Not ModPrint.gFindInfo.History.Contains(CmbFindText.Text) Then
            ModPrint.gFindInfo.History.Insert(0, CmbFindText.Text)
            If ModPrint.gFindInfo.History.Count > 50 Then
                ModPrint.gFindInfo.History.RemoveAt(ModPrint.gFindInfo.History.Count - 1)
            End If
        End If

        ' ItemsSource is assigned again here so the combo box points at the updated history list.
        CmbFindText.ItemsSource = ModPrint.gFindInfo.History
        With ModPrint.gFindInfo
            ' Direction, case and whole-word flags go into the shared gFindInfo, which both drives
            ' this search and is read back by SearchPanel_Initialized.
            If chkSearchUp.IsChecked <> True Then
                .SearchDirection = FindDirection.Forward
            Else
                .SearchDirection = FindDirection.Back
            End If
            .IgnoreCase = chkIgnoreCase.IsChecked
            .WholeWord = chkMatchWholeWord.IsChecked
            .Pattern = Trim(CmbFindText.Text)
        End With
        Dim brep As AsReportViewer
        ' The search runs on the host's current panel, which need not be this viewer; if that
        ' panel is not a viewer, nothing is searched, and either way this viewer's report panel is
        ' activated.
        brep = TryCast(Settings.HostingEnvironment().CurrentPanel, AsReportViewer)
        If Not IsNothing(brep) Then
            brep.FindText(ModPrint.gFindInfo)
            MainReportPanel.IsActive = True
        Else
            MainReportPanel.IsActive = True
        End If
    End Sub

    Public Sub ShowSearchPanel()
        SearchPanel.Visibility = Visibility.Visible
        ' A panel whose Parent is Nothing is inserted again at the top of the layout group;
        ' without this step, making it visible would show nothing.
        If SearchPanel.Parent Is Nothing Then
            Me.MainLayoutGroup.Insert(0, SearchPanel)
        End If
        SearchPanel.IsActive = True
        ' Focus goes into the search text with the caret at the start, so typing can begin at
        ' once.
        FocusManager.SetFocusedElement(SearchPanel, CmbFindText)
        CmbFindText.CaretIndex = 0
    End Sub

    Private Sub CmbFindText_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles CmbFindText.PreviewKeyDown
        If e.Key = Key.Enter Then
            ' Focus moves to the Find button before the search, and the report panel is activated
            ' afterwards, which takes focus away from the text box.
            Keyboard.Focus(btnFindNext)
            SearchTextInreport()
            e.Handled = True
            MainReportPanel.IsActive = True
        End If
    End Sub


    Private Sub chkSearchUp_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles chkSearchUp.EditValueChanged
        ' The button caption follows the direction box, so it reads Find Previous when searching
        ' upward.
        If chkSearchUp.IsChecked = True Then
            btnFindNext.Content = Core.Resources.FindPrevious
        Else
            btnFindNext.Content = Core.Resources.FindNext
        End If

    End Sub

    Public Sub HandleButtonClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        ' linkStr holds the clicked item's caption and is used only for logging failures.
        Dim linkStr As String
        Dim bb = TryCast(sender, BarButtonItem)
        Dim cc As BarCheckItem = TryCast(sender, BarCheckItem)
        If Not IsNothing(bb) Then
            linkStr = bb.Content.ToString
        ElseIf Not IsNothing(cc) Then
            linkStr = cc.Content.ToString
        Else
            linkStr = ""
        End If
        Try
            ' Buttons are dispatched by their control Name, so renaming a button in XAML silently
            ' stops its action; a Name with no matching Case does nothing.
            If Not IsNothing(bb) AndAlso IsNothing(cc) Then
                Select Case bb.Name
                    Case "bDataViewAdd"
                        Add()
                    Case "bDataViewEdit"
                        ' Edit falls back to View when only viewing is allowed, which matches
                        ' SetBarStates enabling this button if either is allowed.
                        If AllowEdit() Then
                            Edit()
                        ElseIf AllowView() Then
                            View()
                        End If
                    Case "bDataViewDelete"
                        Delete()
                    Case "bDataViewCreateCopy"
                        CreateCopy()
                    Case "bDataViewDocument"
                        Preview()
                    Case "bDocumentHistory"
                        DocumentHistory()
                    Case "bShowDataViewDialog"
                        If DialogSupported() Then
                            ShowDialog()
                        End If
                    Case "bRefreshDataView"
                        ' The connection state is checked before refreshing.
                        Settings.CheckConnectionState()
                        Refresh()
                    Case "bPrintPreview"
                        If ChartPanel.IsActive Then
                            PreviewChart()
                        Else
                            PreviewReport()
                        End If
                    Case "bPrint"
                        ' While the chart panel is active, Print opens the chart preview instead
                        ' of printing directly.
                        If ChartPanel.IsActive Then
                            PreviewChart()
                        Else
                            PrintReport()
                        End If
                    Case "bExportDocumentWord"
                        ExportWord()
                    Case "bExportDocumentExcel"
                        ExportExcel()
                    Case "bPrintOptions"
                        Dim PageSetupWindow As New WndPageSetup
                        PageSetupWindow.ReportKind = Me.ReportName
                        PageSetupWindow.ShowDialog()
                    Case "bExportXls"
                        ExportToExcel("xls", "c:\tmp\export", "Sheet1")
                    Case "bExportXlsX"
                        ExportToExcel("xlsx", "c:\tmp\export", "Sheet1")
                    Case "cmdColors"
                        SetSelectedColor()
                    Case "cmdFind"
                        ShowSearchPanel()
                    Case "CmdCopy"
                        CopySelection()
                End Select
            End If
            If Not IsNothing(cc) Then
                Select Case cc.Name
                    Case "chkReportDetail"
                        ' Detail content is filled before the panel is shown, so it never appears
                        ' with old data.
                        If cc.IsChecked = True Then
                            FillDetail()
                            DetailsPanel.Visibility = Visibility.Visible
                        Else
                            DetailsPanel.Visibility = Visibility.Collapsed
                        End If
                End Select
            End If

        Catch ex As ASException
            Settings.HostingEnvironment.ErrorHandler(ex)
        Catch ex As Exception
            Settings.GibraltarLogInformation(linkStr, ex.Message, "System.Info")
            Settings.HostingEnvironment.ErrorHandler(ex)
        Finally
            ' The operation context is cleared after every click, whether it succeeded or failed.
            Settings.HostingEnvironment.BOS.CSBase.ClearOperationContext()
        End Try

    End Sub

    ''' <summary>
    ''' Enables each command from the report's permission checks; document preview and the Word and
    ''' Excel document exports all follow AllowPreview.
    ''' </summary>
    Private Sub SetBarStates()
        bRefreshDataView.IsEnabled = Report.AllowRefresh
        bShowDataViewDialog.IsEnabled = DialogSupported()

        bDataViewAdd.IsEnabled = AllowAdd()
        bDataViewEdit.IsEnabled = (AllowEdit() OrElse AllowView())
        bDataViewDelete.IsEnabled = AllowDelete()
        bDataViewCreateCopy.IsEnabled = AllowCreateCopy()
        bDataViewDocument.IsEnabled = AllowPreview()
        bDocumentHistory.IsEnabled = AllowDocumentHistory()
        ' Under InternetTradeAdmin the history button is hidden whatever AllowDocumentHistory returns.
        If SettingsHelper.SystemType = SystemTypes.InternetTradeAdmin Then bDocumentHistory.IsVisible = False
        bExportDocumentWord.IsEnabled = AllowPreview()
        bExportDocumentExcel.IsEnabled = AllowPreview()
        bExportDocumentXML.IsEnabled = False
        bPrintPreview.IsEnabled = True
        cmdGroupPanel.IsEnabled = False
        cmdAutoFilter.IsEnabled = False
        btnFilterSelected.IsEnabled = False
        cmdClearSort.IsEnabled = False
        bPrint.IsEnabled = True
        bExportToExcel.IsEnabled = True
        bSelect.IsEnabled = False
        cmdSelectMarked.IsEnabled = False
        cmdSelectAll.IsEnabled = True
        cmdFind.IsEnabled = True
        cmdCopy.IsEnabled = True
        cmdColors.IsEnabled = True
        chkReportDetail.IsEnabled = True
    End Sub


    Private Sub PreviewChart()
        Dim link1 As New SimpleLink
        ' DetailCount of 1 means CreateDetail runs once, so the chart is printed as a single
        ' detail.
        link1.DetailCount = 1

        link1.DetailTemplate = CType(Application.Current.Resources("ChartPreviewData"), DataTemplate)

        AddHandler link1.CreateDetail, AddressOf sl_CreateDetail
        Dim pi As New PrintInfo(ReportName)

        With link1.PrintingSystem.PageSettings
            .PaperKind = System.Drawing.Printing.PaperKind.A4
            ' The stored margins are multiplied by 100, e.g. a margin of 0.5 becomes 50.
            .Margins.Left = pi.MarginLeft * 100
            .Margins.Right = pi.MarginRight * 100
            .Margins.Top = pi.MarginTop * 100
            .Margins.Bottom = pi.MarginBottom * 100
            ' Only the exact text "Landscape" gives landscape; any other value prints in portrait.
            If pi.PaperOrientation = "Landscape" Then
                link1.Landscape = True
            Else
                link1.Landscape = False
            End If
        End With
        link1.CreateDocument(True)
        link1.ShowPrintPreviewDialog(Settings.HostingEnvironment, Me.Caption.ToString())
    End Sub

    Private Sub sl_CreateDetail(sender As Object, e As CreateAreaEventArgs)
        ' The chart is painted through a VisualBrush into a rectangle 50 units narrower than the
        ' usable page width and as tall as the chart is shown on screen.
        Dim dv As New VisualBrush(Chart)
        Dim rb As New DrawingVisual
        Dim rbc As DrawingContext = rb.RenderOpen()
        Dim sl As SimpleLink = CType(sender, SimpleLink)
        rbc.DrawRectangle(dv, Nothing, New Rect(0, 0, sl.PrintingSystem.PageSettings.UsablePageSize.Width - 50, Chart.ActualHeight))
        rbc.Close()

        ' The bitmap is the size of the usable page in pixels at 96 DPI, so chart content taller
        ' than the page is cut off; the bitmap becomes the printed detail.
        Dim rtb As New RenderTargetBitmap(CInt(sl.PrintingSystem.PageSettings.UsablePageSizeInPixels.Width), CInt(sl.PrintingSystem.PageSettings.UsablePageSizeInPixels.Height), 96, 96, PixelFormats.Pbgra32)
        rtb.Render(rb)
        e.Data = rtb
    End Sub

    ''' <summary>
    ''' Creates the documents and row-tracking state; ClearAll and the fill code use these
    ''' collections, so this must run first.
    ''' </summary>
    Private Sub InitReport()
        myFlowDocument = New System.Windows.Documents.FlowDocument
        myHeader = New System.Windows.Documents.FlowDocument
        myFooter = New System.Windows.Documents.FlowDocument

        scV.Document = myFlowDocument
        DetailsDocument = New System.Windows.Documents.FlowDocument
        Dim bnd As New System.Windows.Data.Binding("FontFamily")
        bnd.Source = Settings.HostingEnvironment
        ' The details document takes its font family from the hosting environment through a
        ' binding, so it follows that font when it changes.
        DetailsDocument.SetBinding(FontFamilyProperty, bnd)
        DetailsPanel.Caption = Core.Resources.ReportDetails
        DetailsDocument.FontSize = 3

        scVFooter.Document = myFooter
        scVHeader.Document = myHeader
        RepRows = New List(Of AsRepRow)
        PageBreaks = New Dictionary(Of Integer, String)
        ' A filled range of -1 to -1 means no rows have been filled yet; ClearAll sets the same
        ' values.
        FilledStartValue = -1
        FilledEndValue = -1
        FilledWidth = 0
        SelectedRows = New SortedDictionary(Of Integer, Object)
        AllSelected = False
        ActiveRow = New ReportActiveRow
        ActiveRow.ActiveRow = -1
        ActiveRow.SelectedCount = 0
        ' Changes to the active row or selection count are passed to ShowStatus.
        AddHandler ActiveRow.PropertyChanged, AddressOf ShowStatus
        TablesDefs = New Dictionary(Of String, AsRepTableDef)
        InitColorsTotals()
    End Sub

    ''' <summary>
    ''' Resets the fill state for a new run but keeps the documents, selected rows and colour
    ''' totals.
    ''' </summary>
    Public Sub ClearAll()
        RepRows.Clear()
        PageBreaks.Clear()
        FilledStartValue = -1
        FilledEndValue = -1
        FilledWidth = 0
        UnmovableHeaderLinesCount = 0
        UnmovableFooterLinesCount = 0
        ActiveRow.ActiveRow = -1
        ' TablesDefs is replaced with a new dictionary rather than cleared, so code holding the
        ' old dictionary keeps its entries.
        TablesDefs = New Dictionary(Of String, AsRepTableDef)
        FirstFillDone = False
    End Sub
    Public Sub ReDrawActivePage()
        Dim ActiveRowNo As Integer
        Dim r As New Rect
        Dim scr As ScrollViewer = Nothing
        ' The first visible row found here drives both the refill and the navigation, so the
        ' redrawn page opens at the same row it showed before.
        FindFirstVisibleRow(r, ActiveRowNo, scr)
        FillVisiblePart(ActiveRowNo, False)
        NavigateToRow(ActiveRowNo)
    End Sub

End Class
