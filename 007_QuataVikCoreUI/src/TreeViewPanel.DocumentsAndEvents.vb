' Implements the document, export and event-handling side of TreeViewPanel. Document preview,
' printing and export build a report from `itv` for the focused row or every selected row and pass
' it to `DocumentPrint`. Rows can also be written to an XML file through an exchange processor,
' and toolbar clicks are routed to the matching panel action. Further handlers keep the status bar
' in step with the tree, manage button-column tooltips and shortcut keys, and save column widths
' to the registry on unload. `TREE_PropertyChanged` refreshes `selectedRowsCount` before calling
' `ShowOnStatusBar`, which reads that count.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports DevExpress.Xpf.Grid
Imports DevExpress.Data
Imports DevExpress.Spreadsheet
Imports System.ComponentModel
Imports System.ServiceModel
Imports System.Windows.Input
Imports Microsoft.Win32
Imports System.Text
Imports System.Xml
Imports System.Threading.Thread
Imports QuataVik.Core.Documents

Partial Public Class TreeViewPanel
    Inherits DevExpress.Xpf.Docking.DocumentPanel


    ''' <summary>
    ''' Builds one printable report and hands it to `DocumentPrint` in the given mode. With zero or
    ''' one selected row, a single `itv.Preview` call supplies the template. With several rows, each
    ''' row is previewed in turn: templates are combined page by page, and non-template results are
    ''' kept as file paths for a merge afterwards. For example, with three rows where the second
    ''' returns a path, pages from rows one and three are combined and `IsMerge` becomes true.
    ''' </summary>
    Sub PreviewDoc(mode As PrintMode)
        ' Preview document.
        Dim IsMerge As Boolean = False
        Dim DocumentsPaths As New List(Of String)
        Dim outputPath As String = ""

        ' Without a focused row nothing is previewed, even when rows are selected.
        If GetFocusedRow() Is Nothing Then Exit Sub

        ' Collects per-row failures from the multi-row loop so one bad row does not stop the
        ' others; it is shown only at the end and only if something was added.
        Dim dlg As New EnumerateErrorsReportViewer(Core.Resources.PreviewErrorsReportTitle, "PreviewDocsErrors")
        Dim rowhandles As List(Of Integer)
        ' A count of zero or one takes the single-preview path; any larger count takes the per-row
        ' loop.
        Dim choosenitems As Integer = GetSelectedRowsCount()

        Dim PrintableReportTemplate As XtraReportTemplate

        ' The wait cursor is cleared either just before the early return for a non-template result
        ' or after the report is built.
        Mouse.OverrideCursor = Cursors.Wait

        If choosenitems = 0 OrElse choosenitems = 1 Then
            Dim oPreview
            If choosenitems = 0 Then
                ' With no selection the code passes -1 instead of a row handle.
                oPreview = itv.Preview(-1, Nothing)
            Else
                rowhandles = GetSelectedRowHandles()
                oPreview = itv.Preview(rowhandles.Item(0), Nothing)
            End If
            ' A result that is not a report template is opened by its string form through the
            ' shell; no result at all is reported as a missing template. The cursor is reset
            ' first because the method returns here, and the error dialog is never shown on this
            ' path.
            If Not TypeOf (oPreview) Is XtraReportTemplate Then
                Mouse.OverrideCursor = Nothing
                If IsNothing(oPreview) Then Throw New DocumentPreviewException(Core.Resources.PrintTemplateNotFound)
                Process.Start(oPreview.ToString())
                Exit Sub
            End If

            ' Only a report template reaches this assignment, because every other single-path
            ' result returns earlier.
            PrintableReportTemplate = oPreview

        Else
            Dim oPreview

            Dim tempPrintableReportTemplate As XtraReportTemplate = Nothing

            ' This fresh template, with the Documents bookmark and continuous numbering, is
            ' replaced whenever row 0 yields a template. It therefore collects pages only when the
            ' first row fails or returns a path.
            PrintableReportTemplate = New XtraReportTemplate
            PrintableReportTemplate.Bookmark = Core.Resources.Documents
            PrintableReportTemplate.CreateDocument()
            PrintableReportTemplate.PrintingSystem.ContinuousPageNumbering = True

            rowhandles = GetSelectedRowHandles()

            For i As Integer = 0 To rowhandles.Count - 1
                Try
                    oPreview = itv.Preview(rowhandles.Item(i), Nothing)

                    tempPrintableReportTemplate = TryCast(oPreview, XtraReportTemplate)
                    If Not IsNothing(tempPrintableReportTemplate) Then
                        ' Row 0's template becomes the base report; every later template has its
                        ' pages appended to whichever report is current.
                        If i = 0 Then PrintableReportTemplate = tempPrintableReportTemplate Else PrintableReportTemplate.Pages.AddRange(tempPrintableReportTemplate.Pages)
                    ElseIf IsNothing(oPreview) Then
                        ' Thrown inside the Try, so the catch below turns it into a dialog entry
                        ' and the loop moves on to the next row.
                        Throw New DocumentPreviewException(Core.Resources.PrintTemplateNotFound)
                    Else
                        ' Any other result is taken as a document path by its string form and
                        ' joins the merge list.
                        DocumentsPaths.Add(oPreview.ToString())
                        IsMerge = True
                    End If
                Catch ex As DocumentPreviewException
                    ' When the failure names a document, its description from the hosting
                    ' environment is added after a tab so the dialog shows which document failed.
                    If ex.ISN <> Guid.Empty Then
                        dlg.AddError(ex.Message + vbTab + Settings.HostingEnvironment().getDocumentDescription(ex.ISN), ex.ISN)
                    Else
                        dlg.AddError(ex.Message, Guid.Empty)
                    End If

                Catch ex As Exception
                    dlg.AddError(ex.Message, Guid.Empty)
                End Try
            Next
        End If

        Mouse.OverrideCursor = Nothing
        ' A missing report or one with no pages sends nothing to `DocumentPrint`, but the merge
        ' step and the error dialog below still run.
        If IsNothing(PrintableReportTemplate) OrElse PrintableReportTemplate.Pages.Count = 0 Then

        ElseIf choosenitems = 0 OrElse choosenitems = 1 Then
            ' The single-row call passes the template's `Tag`, where the multi-row calls pass
            ' `Core.Resources.Documents`.
            DocumentPrint(PrintableReportTemplate, mode, choosenitems, PrintableReportTemplate.Tag, True, "")
        Else
            ' Only a Word export that also has files to merge passes False and `outputPath`; every
            ' other multi-row case passes True and an empty string.
            If IsMerge AndAlso mode = PrintMode.ExportToWord Then
                DocumentPrint(PrintableReportTemplate, mode, choosenitems, Core.Resources.Documents, False, outputPath)
            Else
                DocumentPrint(PrintableReportTemplate, mode, choosenitems, Core.Resources.Documents, True, "")
            End If
        End If

        If IsMerge Then
            ' Runs after printing. The third argument is true for every mode except PDF printing,
            ' and the fourth is true only for Print.
            DataViewPanel.MergeDocxFiles(outputPath, DocumentsPaths, mode <> PrintMode.PrinttoPDF, mode = PrintMode.Print)
        End If

        ' The dialog appears only if at least one row added an error.
        If dlg.HasErrors Then
            dlg.Show(False, True)
        End If

    End Sub

    ''' <summary>
    ''' Writes the focused row, or each selected row, into one XML file chosen by the user. The file
    ''' has a single root `Exchange` element. The folder of the saved file is remembered in the
    ''' registry value `ExportDirectory` and offered as the starting folder next time.
    ''' </summary>
    Sub ExportToXML()
        ' Export proceeds when there is either a selection or a focused row.
        If GetSelectedRowsCount() = 0 AndAlso GetFocusedRow() Is Nothing Then Exit Sub
        Try
            Dim dlg As New SaveFileDialog
            Dim registrykey As RegistryKey
            registrykey = Registry.CurrentUser.OpenSubKey(SettingsHelper.RegistryKey, False)
            If Not registrykey Is Nothing Then
                ' A missing `ExportDirectory` value falls back to the current directory.
                dlg.InitialDirectory = DirectCast(registrykey.GetValue("ExportDirectory", Directory.GetCurrentDirectory()), String)
            End If
            ' Also covers a stored folder that has since been deleted.
            If registrykey Is Nothing OrElse Not Directory.Exists(dlg.InitialDirectory) Then
                dlg.InitialDirectory = Directory.GetCurrentDirectory()
            End If
            If Not registrykey Is Nothing Then registrykey.Close()

            ' The default name is "Export_" followed by month, day, hour and minute in the
            ' `MMdd_HHmm` pattern.
            dlg.FileName = "Export_" & Format(Date.Now, "MMdd_HHmm")
            dlg.DefaultExt = ".xml"
            dlg.Filter = "XML Files (.xml)|*.xml"
            If dlg.ShowDialog().GetValueOrDefault() Then
                Mouse.OverrideCursor = Cursors.Wait
                Dim OpenPath As String = dlg.FileName
                ' `FileMode.Create` overwrites a file of the same name without a further prompt.
                Using stream As New IO.FileStream(OpenPath, IO.FileMode.Create)
                    Dim writerSettings As New XmlWriterSettings()
                    writerSettings.Encoding = Encoding.UTF8
                    writerSettings.NamespaceHandling = NamespaceHandling.OmitDuplicates
                    writerSettings.Indent = True
                    ' The writer sits in the inner Using and the stream in the outer one, so the
                    ' writer is flushed and closed before its stream.
                    Dim writer As XmlWriter = XmlWriter.Create(stream, writerSettings)

                    ' A single processor serializes every exported object into the same writer, so
                    ' all objects end up under one root element.
                    Dim exchangeProc As Exchange.ExchangeProcessorBase = Settings.HostingEnvironment().BOS().CreateExchangeProcessor()
                    Using writer
                        writer.WriteStartDocument()
                        ' The root element opened here is closed after all rows are written, so
                        ' every serialized object becomes its child.
                        writer.WriteStartElement("Exchange", "http://www.quatavik.am/Accountant/6.0")
                        Dim [handles] As List(Of Integer) = GetSelectedRowHandles()
                        If [handles].Count = 0 Then
                            ' Если нет выбранных строк - экспортируется фокусированная строка
                            Dim exportobj As Exchange.ExchangeBase()
                            ' `PrepareToExport` may return Nothing or an empty array; such a row
                            ' adds nothing to the file.
                            exportobj = itv.PrepareToExport(GetFocusedRow())
                            ' Может быть ряд объектов для экспорта, которые лучше здесь не обрабатывать
                            If Not exportobj Is Nothing AndAlso System.Linq.Enumerable.Count(exportobj) > 0 Then
                                For Each exportitem In exportobj
                                    exchangeProc.Serialize(exportitem, writer)
                                Next
                            End If
                        Else
                            For Each rowhandle As Integer In [handles]
                                Dim row As Object
                                row = GetRow(rowhandle)
                                ' Handles that no longer resolve to a row are skipped silently.
                                If Not row Is Nothing Then
                                    Dim exportobj As Exchange.ExchangeBase()
                                    exportobj = itv.PrepareToExport(row)
                                    ' Может быть ряд объектов для экспорта, которые лучше здесь не обрабатывать
                                    If Not exportobj Is Nothing AndAlso System.Linq.Enumerable.Count(exportobj) > 0 Then
                                        For Each exportitem In exportobj
                                            exchangeProc.Serialize(exportitem, writer)
                                        Next
                                    End If
                                End If
                            Next
                        End If

                        writer.WriteEndElement()
                        writer.WriteEndDocument()
                        writer.Flush()
                    End Using
                End Using
                ' Store current directory to registry
                registrykey = Registry.CurrentUser.CreateSubKey(SettingsHelper.RegistryKey)
                ' The directory is stored only after a confirmed save; cancelling the dialog
                ' leaves the stored value unchanged.
                registrykey.SetValue("ExportDirectory", IO.Path.GetDirectoryName(OpenPath))
                registrykey.Close()
            End If
            Mouse.OverrideCursor = Nothing
        Catch ex As Exception
            ' Any failure, including one from the dialog, file access or serialization, goes to
            ' the hosting error handler instead of propagating.
            Settings.HostingEnvironment().ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Checks the connection and records an operation context made of the view caption and the log
    ''' action name. It then closes any open grid context menu and lets `itv` show the focused
    ''' document's history.
    ''' </summary>
    Public Sub DocumentHistory()
        If GetFocusedRow() Is Nothing Then Exit Sub
        Settings.CheckConnectionState()
        Settings.HostingEnvironment().BOS().CSBase().StoreOperationContext(itv.Caption(), Core.Resources.ShowDocumentLog)

        If Not ShownGridMenu Is Nothing Then
            ShownGridMenu.ClosePopup()
        End If
        itv.DocumentHistory()
    End Sub

    Function CreateReport(ByVal showReport As Boolean, Optional ByVal isPreview As Boolean = True) As ReportGrid
        ' The report is built from this panel and keyed by `itv.Name`, the same name the
        ' page-setup button uses as its report kind.
        Return New AsTableReportTree(itv.Name).CreateGroupedReport(Me, showReport, isPreview)
    End Function

    ''' <summary>
    ''' A single handler serves every toolbar item and picks the action by comparing the sender with
    ''' each known item. Only senders that pass the `BarButtonItem` cast are handled. Those that are
    ''' also `BarCheckItem` are toggles and go to the second branch, where their checked state
    ''' decides the action. Any exception from an action is passed to the hosting error handler.
    ''' </summary>
    Private Sub HandleButtonClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        Dim btn As DevExpress.Xpf.Bars.BarButtonItem = TryCast(sender, DevExpress.Xpf.Bars.BarButtonItem)
        Dim btn1 As DevExpress.Xpf.Bars.BarCheckItem = TryCast(sender, DevExpress.Xpf.Bars.BarCheckItem)
        If Not IsNothing(btn) Then
            Try
                If IsNothing(btn1) Then
                    If btn Is bDataViewAdd Then
                        Add()
                    ElseIf btn Is bDataViewEdit Then
                        Edit()
                    ElseIf btn Is bDataViewDelete Then
                        [Delete]()
                    ElseIf btn Is bDataViewCreateCopy Then
                        CreateCopy()
                    ElseIf btn Is bShowDataViewDialog Then
                        ' Clicking the dialog button does nothing when `itv` reports dialogs as
                        ' unsupported.
                        If itv.DialogSupported Then
                            ShowDialog()
                        End If
                    ElseIf btn Is bRefreshDataView Then
                        Refresh()
                    ElseIf btn Is bExportXls Then
                        ExportToExcel("xls", "c:\tmp\export", "Sheet1")
                    ElseIf btn Is bExportXlsX Then
                        ExportToExcel("xlsx", "c:\tmp\export", "Sheet1")
                    ElseIf btn Is cmdFind Then
                        Tree.View.ShowSearchPanel(True)
                    ElseIf btn Is btnFilterSelected Then
                        FilterSelectedRows()
                    ElseIf btn Is btnClearFilter Then
                        ClearFilter()
                    ElseIf btn Is cmdClearSort Then
                        RemoveSort()
                    ElseIf btn Is cmdFilter Then
                        Tree.View.ShowFilterEditor(Nothing)
                    ElseIf btn Is cmdColumnChooser Then
                        ShowColumnChooser(Tree, Nothing)
                    ElseIf btn Is cmdSelectMarked Then
                        SelectCheckedNodes()
                    ElseIf btn Is bPrint Then
                        PrintTree()
                    ElseIf btn Is bPrintOptions Then
                        Dim report As String = itv.Name
                        ' Page settings are scoped by `itv.Name`, matching the name `CreateReport`
                        ' passes to the grouped report.
                        Dim dlg As New WndPageSetup With {
                            .ReportKind = report
                        }
                        dlg.ShowDialog()
                    ElseIf btn Is bDataViewDocument Then
                        PreviewDoc(PrintMode.PrintPreview)
                    ElseIf btn Is bPrintPreview Then
                        PreviewTree()
                    ElseIf btn Is bDocumentHistory Then
                        DocumentHistory()
                    ElseIf btn Is bExportDocumentExcel Then
                        PreviewDoc(PrintMode.ExportToExcel)
                    ElseIf btn Is bExportDocumentWord Then
                        PreviewDoc(PrintMode.ExportToWord)
                    ElseIf btn Is bExportDocumentXML Then
                        ExportToXML()
                    End If
                Else
                    If btn1 Is bExpandCollapseNodes Then
                        ' An unset checked state counts as unchecked, so the nodes collapse.
                        If bExpandCollapseNodes.IsChecked.GetValueOrDefault() Then
                            Tree.View.ExpandAllNodes()
                        Else
                            Tree.View.CollapseAllNodes()
                        End If
                    ElseIf btn1 Is cmdAutoFilter Then
                        ShowFilterRow = cmdAutoFilter.IsChecked.Value
                    ElseIf btn1 Is chkReportDetail Then
                        If btn1.IsChecked.GetValueOrDefault Then
                            ' The details are refilled every time the panel is turned on, before
                            ' it becomes visible; turning it off only hides it.
                            FillDetail()
                            DetailsPanel.Visibility = Visibility.Visible
                        Else
                            DetailsPanel.Visibility = Visibility.Collapsed
                        End If
                    End If
                End If
            Catch ex As Exception
                Settings.HostingEnvironment().ErrorHandler(ex)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Shows the tooltip that `itv` supplies for a button-column image, or a plain "no image"
    ''' tooltip if there is none. The tooltip is opened at once below the image and set to stay
    ''' open. It closes only through `CloseButtonColumnToolTip` or its own behaviour, not on mouse
    ''' movement inside it.
    ''' </summary>
    Private Sub ShowButtonColumnTooltip(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim Tip As ToolTip = itv.GetButtonsToolTip(sender)
        Dim Image As Image = DirectCast(sender, Image)
        If Not IsNothing(Tip) Then
            Image.ToolTip = Tip
        Else
            Tip = New ToolTip()
            Tip.Content = Core.Resources.NoImage
            Image.ToolTip = Tip
        End If

        ' These placement settings are applied to whichever tooltip was assigned, including one
        ' that came from `itv`.
        DirectCast(Image.ToolTip, ToolTip).StaysOpen = True
        DirectCast(Image.ToolTip, ToolTip).Placement = Controls.Primitives.PlacementMode.Bottom
        DirectCast(Image.ToolTip, ToolTip).PlacementTarget = Image
        DirectCast(Image.ToolTip, ToolTip).IsOpen = True
        e.Handled = True
    End Sub

    Private Sub ButtonColumnToolTipClicked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' The sender must be a Button; its `Tag` is forwarded unchanged as the argument.
        itv.ButtonTooltipClick(DirectCast(sender, Button).Tag)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' The tooltip is only closed, not removed, so it stays assigned until the next show replaces
    ''' it.
    ''' </summary>
    Private Sub CloseButtonColumnToolTip(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim control As FrameworkElement = DirectCast(sender, FrameworkElement)
        If Not IsNothing(control.ToolTip) Then
            DirectCast(control.ToolTip, ToolTip).IsOpen = False
        End If
    End Sub


    ''' <summary>
    ''' Converts the grid's zero-based `SortIndex` into the one-based `ColSortIndex`, or -1 when the
    ''' column is not sorted. For example, `SortIndex` 0 with Ascending gives 1, and `SortIndex` 2
    ''' with no sort order gives -1. The handler is detached from every column in `PANEL_Unloaded`.
    ''' </summary>
    Private Sub SortIndexChanged(ByVal sender As Object, ByVal args As EventArgs)
        Dim column As MyTreeColumn = DirectCast(sender, MyTreeColumn)
        If column.SortIndex >= 0 Then
            If column.SortOrder = DevExpress.Data.ColumnSortOrder.Ascending OrElse column.SortOrder = DevExpress.Data.ColumnSortOrder.Descending Then
                column.ColSortIndex = column.SortIndex + 1
                Exit Sub
            End If
        End If
        column.ColSortIndex = -1
    End Sub

    ''' <summary>Обработчик изменения свойства VisibleRowCount у списка строк</summary>
    Private Sub ShowSelectedCount(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        ' Shows the stored count as it is; `TREE_PropertyChanged` recounts it before calling
        ' `ShowOnStatusBar`.
        StatusBarSelectedRows.Content = String.Format(Core.Resources.StatusSelectedRows, selectedRowsCount.Count)
        ' The main window's status bar mirrors the text only while this panel's ribbon is merged
        ' into it.
        If Settings.HostingEnvironment().MainWindowRibbon.IsMergedChild(RibbonControl) Then
            Settings.HostingEnvironment().StatusBarSelectedRows(StatusBarSelectedRows.Content)
        End If
        'индикатор среднего должен быть посчитан даже если не показывается
        Tree.UpdateTotalSummary()
    End Sub


    ''' <summary>
    ''' Предназначена для вывода поля <see cref="CurrentRow">выбранности</see> на статусную строку
    '''Вызывается из обработчика GotFocus Основной панели. Переработана в связи с переходом на формы грид-таблицы
    ''' </summary>
    Public Sub ShowOnStatusBar()
        ' Refreshes the selected-row text and a "current of total" position for the focused node,
        ' copying both to the main window when the ribbon is merged.
        Dim focusedRowHandle As Integer = Tree.View.FocusedRowHandle
        StatusBarSelectedRows.Content = String.Format(Core.Resources.StatusSelectedRows, selectedRowsCount.Count)
        If Settings.HostingEnvironment().MainWindowRibbon.IsMergedChild(RibbonControl) Then
            Settings.HostingEnvironment().StatusBarSelectedRows(StatusBarSelectedRows.Content)
        End If

        ' An invalid focused handle, or the value -999997, shows position 0 out of the visible row
        ' count.
        If GridControl.InvalidRowHandle = focusedRowHandle OrElse -999997 = focusedRowHandle Then
            StatusBarCurrentRow.Content = String.Format(Core.Resources.StatusRows, 0, Tree.VisibleRowCount)
        ElseIf Tree.VisibleRowCount = 0 Then
            StatusBarCurrentRow.Content = String.Format(Core.Resources.StatusRows, 0, 0)
        Else
            ' The position is the node's zero-based visible index plus one; a node at visible
            ' index 4 of 20 rows shows 5 of 20.
            StatusBarCurrentRow.Content = String.Format(Core.Resources.StatusRows, Tree.View.GetNodeVisibleIndex(Tree.View.GetNodeByRowHandle(focusedRowHandle)) + 1, Tree.VisibleRowCount)
        End If
        If Settings.HostingEnvironment().MainWindowRibbon.IsMergedChild(RibbonControl) Then
            Settings.HostingEnvironment().StatusBarCurrentRow(StatusBarCurrentRow.Content)
        End If
    End Sub

    ''' <summary>Обработчик перехода фокуса на листбокс для выбора колонок</summary>
    Private Shared Sub OnTreeColumnChooserListBoxGotFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' The handler is shared, so focus events from any other list box are left unhandled and
        ' pass on.
        If DirectCast(sender, ListBox).Name <> "TreeColumnChooserListBox" Then
            e.Handled = False
            Exit Sub
        End If
        Dim depObj As DependencyObject = DirectCast(e.OriginalSource, DependencyObject)
        Dim depOb1 As ListBoxItem = TryCast(depObj, ListBoxItem)
        ' When a list item itself takes focus, it is selected and focus moves into its first
        ' nested TextBox. The event is marked handled only if such a TextBox exists.
        If Not IsNothing(depOb1) Then
            depOb1.IsSelected = True
            Dim tb As TextBox = FindChildTextBox(depOb1)
            If Not IsNothing(tb) Then
                tb.Focus()
                e.Handled = True
            End If
            Exit Sub
        End If
        ' Focus landing directly on a TextBox only makes its caret visible in read-only mode.
        If TypeOf depObj Is TextBox Then
            Dim tb As TextBox = TryCast(depObj, TextBox)
            tb.IsReadOnlyCaretVisible = True
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Searches depth-first in child order, testing each child before descending into it, and
    ''' returns the first TextBox found. An exception from one child is swallowed and the search
    ''' continues with the next sibling. An element with no children yields Nothing.
    ''' </summary>
    Private Shared Function FindChildTextBox(ByVal el As DependencyObject) As TextBox
        If VisualTreeHelper.GetChildrenCount(el) = 0 Then
            Return Nothing
        End If

        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(el) - 1
            Try
                Dim toFind As DependencyObject = VisualTreeHelper.GetChild(el, i)
                If Not IsNothing(TryCast(toFind, TextBox)) Then
                    Return DirectCast(toFind, TextBox)
                End If

                Dim child As TextBox = FindChildTextBox(toFind)
                If Not IsNothing(child) Then
                    Return child
                End If
            Catch ex As Exception
            End Try
        Next
        Return Nothing
    End Function

    ''' <summary>Вывод выбора колонок</summary>
    Private Sub InvokeShowColumnChooser(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        ' Opens the same column chooser as the `cmdColumnChooser` toolbar button.
        ShowColumnChooser(Tree, Nothing)
    End Sub

    ' Находит список колонок в диалоге выбора и проверяет, что хотя бы элемент выбран, иначе не дает нажать ОК
    Private Shared Sub ValidateDialog(ByVal dlgwindow As DialogWindow, ByVal args As DialogWindowValidationArgs)
        ' If no `lstColumns` list is found by that name, the dialog stays valid.
        Dim lst As DevExpress.Xpf.Editors.ListBoxEdit = TryCast(LogicalTreeHelper.FindLogicalNode(dlgwindow.LayoutControl, "lstColumns"), DevExpress.Xpf.Editors.ListBoxEdit)
        ' если принимает в документе то не проверяет
        If Not IsNothing(lst) AndAlso lst.SelectedItems.Count = 0 AndAlso Not IsNothing(dlgwindow.Owner) AndAlso TypeOf (dlgwindow.Owner) IsNot IDocumentWindow Then
            args.isValid = False
        End If
    End Sub

    Private Sub PANEL_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' The database name and login are copied once at load; later changes in the hosting
        ' environment are not reflected.
        StatusBarDBName.Content = Settings.HostingEnvironment().StatusBarDBName
        StatusBarLogin.Content = Settings.HostingEnvironment().StatusBarLogin
        Tree.View.FilterEditorShowOperandTypeIcon = True
    End Sub

    Private Sub PANEL_GotFocus(sender As Object, e As RoutedEventArgs) Handles Me.GotFocus
        ' A floating panel shows its own status bar; for a docked panel the visibility is left as
        ' it is.
        If Me.IsFloating Then
            RibbonStatusBar.Visibility = Visibility.Visible
        End If
        ShowOnStatusBar()
    End Sub

    Private Sub PANEL_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown
        ' Modifiers must equal Control exactly, so Ctrl+Shift+F4 does not close the panel.
        If e.Key = Key.F4 AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
            Settings.HostingEnvironment().ClosePanel(Me)
            e.Handled = True
            Exit Sub
        End If

        ' Either plus key returns here whatever the modifiers, so the minus checks below never run
        ' for a plus key.
        If e.Key = Key.Add OrElse e.Key = Key.OemPlus Then
            If Keyboard.Modifiers = ModifierKeys.Control Then
                ' Ctrl with plus passes True to `SelectRowsByMask`, and Ctrl with minus passes
                ' False.
                SelectRowsByMask(True)
                e.Handled = True
            End If
            Exit Sub
        End If

        If e.Key = Key.OemMinus OrElse e.Key = Key.Subtract Then
            If Keyboard.Modifiers = ModifierKeys.Control Then
                SelectRowsByMask(False)
                e.Handled = True
            End If
        End If
    End Sub

    Private Sub PANEL_PreviewMouseWheel(sender As Object, e As MouseWheelEventArgs) Handles Me.PreviewMouseWheel
        ' Treeview doesn't support horizontal wheel scroll by default; Ctrl+wheel scrolls horizontally.
        Dim sv As ScrollViewer = DataViewPanel.FindScrollViewer(Me.Tree)

        If Keyboard.Modifiers = ModifierKeys.Control Then
            If Not IsNothing(sv) Then
                ' The wheel delta is subtracted, so a delta of 120 moves the view 120 units to the
                ' left.
                sv.ScrollToHorizontalOffset(sv.HorizontalOffset - e.Delta)
            End If
            ' With Ctrl held, the event is marked handled even when no ScrollViewer is found, so
            ' Ctrl+wheel never reaches the tree.
            e.Handled = True
        Else
            e.Handled = False
        End If
    End Sub

    ''' <summary>
    ''' Detaches the sort-index handlers and saves column widths under
    ''' `TreeView\&lt;itv.Name&gt;\Columns` in the user registry. Missing prerequisites are logged
    ''' as warnings and end the method early.
    ''' </summary>
    Private Sub PANEL_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded

        If IsNothing(itv) Then
            Settings.GibraltarLogWarning(" TreeViewPanel_Unloaded ", "IsNothing(itv)", "System.Info")
            Exit Sub
        End If

        If IsNothing(Tree) Then
            Settings.GibraltarLogWarning(" TreeViewPanel_Unloaded " & itv.Name, "IsNothing(Tree)", "System.Info")
            Exit Sub
        End If
        If Tree.Columns.Count = 0 Then
            Settings.GibraltarLogWarning(" TreeViewPanel_Unloaded " & itv.Name, "Tree.Columns.Count = 0", "System.Info")
            Exit Sub
        End If


        Dim xCol As MyTreeColumn
        For Each col As TreeListColumn In Tree.Columns
            xCol = TryCast(col, MyTreeColumn)
            If Not IsNothing(xCol) Then
                ' Must use the same descriptor and handler as the registration. A
                ' `DependencyPropertyDescriptor` value-changed subscription keeps a strong
                ' reference to the handler's target, which would otherwise keep the panel alive.
                DependencyPropertyDescriptor.FromProperty(ColumnBase.SortIndexProperty, GetType(MyTreeColumn)).RemoveValueChanged(xCol, AddressOf SortIndexChanged)
            Else
                Settings.GibraltarLogWarning(" TreeViewPanel_Unloaded " & itv.Name, "IsNothing(xCol) " & col.Name, "System.Info")
            End If

        Next

        Try
            ' Widths are saved only when `itv` has a name and non-empty data; otherwise any
            ' previously stored widths are kept.
            If Not String.IsNullOrWhiteSpace(itv.Name) _
                AndAlso Not IsNothing(itv.Data) _
                AndAlso itv.Data.Count > 0 Then

                Dim registrykey As RegistryKey
                Dim ColumnKey As RegistryKey
                registrykey = Registry.CurrentUser.CreateSubKey(SettingsHelper.RegistryKey & "\TreeView\" & itv.Name)
                If Not IsNothing(registrykey) Then
                    ColumnKey = registrykey.CreateSubKey("Columns")
                    For Each col In Tree.Columns
                        Dim keyvalue As String
                        ' Each width is written as a string under the trimmed column name; a width
                        ' whose text is "NaN" is skipped and keeps its old stored value.
                        keyvalue = col.ActualWidth
                        If keyvalue <> "NaN" Then
                            ColumnKey.SetValue(col.Name.Trim(), keyvalue)
                        End If

                    Next
                    ColumnKey.Close()
                    registrykey.Close()
                End If
            End If

        Catch ex As Exception
            ' A registry failure is only logged, so unloading still completes.
            Settings.GibraltarLogWarning(" TreeViewPanel_Unloaded " & itv.Name, "Storing column widths in registry failed: " & ex.Message, "System.Info")
        End Try

    End Sub
    Private Sub TREE_PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Handles Tree.PropertyChanged
        If e.PropertyName = "VisibleRowCount" Then
            ' The selected count is recomputed first because `ShowOnStatusBar` reads
            ' `selectedRowsCount` rather than counting itself.
            selectedRowsCount.Count = GetSelectedRowHandles().Count
            ShowOnStatusBar()
        End If
    End Sub
End Class
