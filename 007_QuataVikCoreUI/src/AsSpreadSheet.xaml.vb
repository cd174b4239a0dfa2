' Hosts a spreadsheet control in a docked document panel. The panel either opens Excel workbooks
' or renders a report viewer's rows into a protected worksheet. FillReport writes the report title
' lines as parameter rows at the top. It then passes each report row to AddRepRow, which resolves
' widths and styles through GetRowSizeAndStyle and FormatCell before CreateCell writes merged,
' formatted cells. ParamsRowCount is the shared offset between sheet rows and report rows, and
' MyReport supplies the rows. The context menu, double click, Enter key, page breaks and print
' ranges all use that offset to act on the matching report row. Show docks the panel and readies
' its bars. SetPrintSettings runs before each print or preview.
Imports DevExpress.Xpf.Bars
Imports DevExpress.Spreadsheet
Imports System.IO
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Ribbon
Imports QuataVik.Core
Imports Gibraltar
Imports DevExpress.XtraSpreadsheet.Services
Imports DevExpress.XtraSpreadsheet.Commands
Imports DevExpress.Xpf.Spreadsheet
Imports UIResources = QuataVik.Core.UI.Resources

''' <summary>
''' The same panel type serves plain workbooks and report output. Most report-only behaviour checks
''' both IsRepViewerBased and whether the active sheet is protected.
''' </summary>
Public Class AsSpreadSheet
    Inherits DevExpress.Xpf.Docking.DocumentPanel
    Public AddFunction, EditFunction, DeleteFunction, CreateCopyFunction, PreviewFunction, DocumentHistoryFunction As BarButtonItemLink
    ''' <summary>
    ''' Set to True by FillReport and by SetBarStates once a report is attached. It switches
    ''' captions, print settings and the row-action handlers to report mode.
    ''' </summary>
    Public Property IsRepViewerBased As Boolean = False
    ''' <summary>
    ''' Report whose rows, table definitions, page breaks and actions feed the sheet. It stays
    ''' Nothing for workbooks opened from file or created empty.
    ''' </summary>
    Private MyReport As AsReportViewer
    Public Property ExportName As String
    ''' <summary>
    ''' Last save file name seen by AsSpreadSheet_LayoutUpdated. It starts empty, so the first
    ''' differing CurrentFileName triggers a caption update.
    ''' </summary>
    Private MyFileName As String
    ''' <summary>
    ''' Rebuilt on every SetPrintSettings call, named after the report when the sheet is a protected
    ''' report sheet.
    ''' </summary>
    Private ReportPrintInfo As PrintInfo

    Public Sub New()
        InitializeComponent()
        If IsApplicationThemeOffice2013 Then
            ' Under the Office2013 theme the formula bar is pulled outward by 6 units horizontally
            ' and 8 vertically through negative margins.
            formulaBar.Margin = New Thickness(-6, -8, -6, -8)
        End If
        CaptionImage = GetImage("table_export_excel_16.png", False, "")
        MyFileName = ""
        Caption = ""
        ToolTip = ""
        ' Gives the workbook the thread's culture, so typed numbers and dates follow the user's
        ' regional settings.
        MyDocument.Document.Options.Culture = System.Threading.Thread.CurrentThread.CurrentCulture
    End Sub

    Public Delegate Sub ShowDialogCommand()
    ''' <summary>
    ''' Callback for the dialog button when no report is attached. SetBarStates enables that button
    ''' only when this is set, and bShowDataViewDialog_ItemClick invokes it.
    ''' </summary>
    Public Property ShowDialogSub As ShowDialogCommand
    ''' <summary>
    ''' Called by Show before the panel is docked. It hooks the cell context menu and sets localized
    ''' captions on the data-view buttons.
    ''' </summary>
    Private Sub InitSpreadSheet()
        FloatOnDoubleClick = False
        AllowDrag = True
        AddHandler MyDocument.PopupMenuShowing, AddressOf ShowSPSMenu
        LoadBarItemsTitles(BarManager)
        SetCoreImages(BarManager)
        MyDocument.ShowCellToolTipMode = ShowCellToolTipMode.Always
        MyDocument.Options.Behavior.Selection.AllowMultiSelection = True
        bDataViewAdd.Content = UIResources.NewAdd
        ' The edit button reads Open instead of Edit in the sales management system type.
        bDataViewEdit.Content = If(SettingsHelper.SystemType = SystemTypes.SalesManagement, UIResources.Open, UIResources.Edit)
        bDataViewDelete.Content = UIResources.Delete
        bDataViewCreateCopy.Content = UIResources.Copy
        bRefreshDataView.Content = UIResources.Refresh
        bExportDocumentExcel.Content = UIResources.ExportToExcel
    End Sub
    ''' <summary>
    ''' With a report, each button takes its enabled state from the report's permissions and keeps
    ''' the matching report-viewer button in Tag. Without a report, the report buttons are disabled
    ''' and their tags cleared. FillReport calls this again after attaching the report, so the bars
    ''' follow the latest state.
    ''' </summary>
    Private Sub SetBarStates()
        If MyReport IsNot Nothing Then
            With MyReport.Report
                bRefreshDataView.IsEnabled = .AllowRefresh
                bRefreshDataView.Tag = MyReport.bRefreshDataView
                bShowDataViewDialog.IsEnabled = .DialogSupported
                bShowDataViewDialog.Tag = MyReport.bShowDataViewDialog
                bDataViewDocument.IsEnabled = .AllowPreview
                bDataViewDocument.Tag = MyReport.bDataViewDocument
                bPrintOptions.IsEnabled = True
                bPrintOptions.Tag = MyReport.bPrintOptions
                bExportDocumentExcel.IsEnabled = .AllowPreview
                bExportDocumentExcel.Tag = MyReport.bExportDocumentExcel
                bDocumentHistory.IsEnabled = .AllowDocumentHistory
                bDocumentHistory.Tag = MyReport.bDocumentHistory
                bDataViewAdd.IsEnabled = .AllowAdd
                bDataViewAdd.Tag = MyReport.bDataViewAdd
                ' Edit stays usable when the report allows either editing or only viewing.
                bDataViewEdit.IsEnabled = .AllowEdit OrElse .AllowView
                bDataViewEdit.Tag = MyReport.bDataViewEdit
                bDataViewDelete.IsEnabled = .AllowDelete
                bDataViewDelete.Tag = MyReport.bDataViewDelete
                bDataViewCreateCopy.IsEnabled = .AllowCreateCopy
                bDataViewCreateCopy.Tag = MyReport.bDataViewCreateCopy
                bExportDocumentWord.Tag = MyReport.bExportDocumentWord
                bExportDocumentWord.IsEnabled = .AllowPreview
                bExportDocumentXML.IsEnabled = False
                chkReportDetail.IsEnabled = True
                IsRepViewerBased = True
            End With
        Else
            bRefreshDataView.IsEnabled = False
            bRefreshDataView.Tag = Nothing
            ' Without a report, the dialog button depends only on whether a ShowDialogSub callback
            ' was supplied.
            bShowDataViewDialog.IsEnabled = ShowDialogSub IsNot Nothing
            bShowDataViewDialog.Tag = Nothing
            bDataViewDocument.Tag = Nothing
            bPrintOptions.Tag = Nothing
            chkReportDetail.IsEnabled = False
            bPrintOptions.IsEnabled = True
            bExportDocumentExcel.Tag = Nothing
            bDocumentHistory.Tag = Nothing
            bDataViewAdd.IsEnabled = False
            bDataViewEdit.IsEnabled = False
            bDataViewEdit.Tag = Nothing
            bDataViewDelete.IsEnabled = False
            bDataViewCreateCopy.IsEnabled = False
            bDataViewDocument.IsEnabled = False
            bDocumentHistory.IsEnabled = False
            bExportDocumentWord.IsEnabled = False
            bExportDocumentExcel.IsEnabled = False
            bExportDocumentXML.IsEnabled = False
        End If
        ' Document history is hidden for the internet trade admin system type, whichever branch
        ' above ran.
        If SettingsHelper.SystemType = SystemTypes.InternetTradeAdmin Then
            bDocumentHistory.IsVisible = False
        End If
    End Sub
    ''' <summary>
    ''' Initializes and sets the bar states before docking, then activates the panel. Custom
    ''' worksheet functions are registered on the current workbook last. bOpenAsChild is passed
    ''' through to the host's document group.
    ''' </summary>
    Public Sub Show(Optional ByVal bOpenAsChild As Boolean = True)
        InitSpreadSheet()
        SetBarStates()
        HostingEnvironment().AddPanelToDocumentGroup(Me, bOpenAsChild)
        HostingEnvironment().LayoutManager.Activate(Me)
        HostingEnvironment().InitSpreadsheetFunctions(MyDocument.ActiveWorksheet.Workbook.CustomFunctions)
    End Sub

    Public Sub ShowFormulaBar()
        ' Connects the formula bar to this spreadsheet control so it follows the active cell.
        formulaBar.SpreadsheetControl = MyDocument
    End Sub

    ''' <summary>
    ''' Every range merged by CreateCell for a cell spanning several columns. It is cleared at the
    ''' start of each FillReport.
    ''' </summary>
    Public MergedRanges As New List(Of Range)

    ''' <summary>
    ''' Number of sheet rows above the first report row: one per title line plus one spacer row.
    ''' Sheet row minus this value gives the RepRows index.
    ''' </summary>
    Private ParamsRowCount As Integer = 0

    ''' <summary>
    ''' Replaces the active sheet's contents with the report. The steps are unprotect, clear, write
    ''' title lines, write report rows, add an auto filter, freeze headers, protect, then caption
    ''' and print settings. MyReport is replaced even when the fill stops early.
    ''' </summary>
    Public Sub FillReport(ByVal rep As AsReportViewer, Optional FirstRowNum As Integer = 1, Optional ByVal ForceRefresh As Boolean = False)
        Dim MyrepRowCounter As Integer = 0
        MyReport = rep
        ' Unprotects with an empty password and ignores any failure. The check below stops the
        ' fill when the sheet is still protected afterwards.
        Try
            If MyDocument.ActiveWorksheet.IsProtected Then
                MyDocument.ActiveWorksheet.Unprotect("")
            End If
        Catch ex As Exception
        End Try
        If MyDocument.ActiveWorksheet.IsProtected Then
            MessageBox.Show("Active Sheet is protected!")
            Exit Sub
        End If
        IsRepViewerBased = True
        ' Clears values, formats, print range and merges from the previous fill, so nothing from
        ' an earlier report survives in the used range.
        MyDocument.ActiveWorksheet.ClearContents(MyDocument.ActiveWorksheet.GetUsedRange)
        MyDocument.ActiveWorksheet.ClearFormats(MyDocument.ActiveWorksheet.GetUsedRange)
        MyDocument.ActiveWorksheet.ClearPrintRange()
        MyDocument.ActiveWorksheet.UnMergeCells(MyDocument.ActiveWorksheet.GetUsedRange)
        ' An empty report leaves the sheet cleared and unprotected, with no title lines written.
        If rep.RepRows.Count = 0 Then
            Exit Sub
        End If
        If ParamsRowCount > 0 Then
            ' Shows the parameter rows hidden by a previous fill before new content is written
            ' over them.
            ActiveSheet.Rows.Unhide(0, ParamsRowCount)
        End If
        MergedRanges.Clear()
        MyDocument.ActiveWorksheet.HorizontalPageBreaks.Clear()
        ' Both early exits above come before this call, so BeginUpdate is paired with the
        ' EndUpdate in the Finally below, which runs even when the fill fails.
        MyDocument.Document.BeginUpdate()
        Try
            MyDocument.FontFamily = New Windows.Media.FontFamily(GetFontFamily(False))
            ' Unlocks every column from A to XFD. After Protect, only the cells CreateCell locks
            ' are read-only.
            MyDocument.ActiveWorksheet.Range("$A:$XFD").Protection.Locked = False
            ' Each CRLF-separated title line goes into column A of its own row from row 0. For
            ' example, two lines fill rows 0 and 1, leave row 2 as a spacer, and the first report
            ' row lands on sheet row 3.
            Dim ReportSettings() As String = Split(rep.ReportTitle, vbCrLf)
            ParamsRowCount = 0
            Dim ShowDetailedParams As Boolean = chkReportDetail.IsChecked
            For i As Integer = 0 To UBound(ReportSettings)
                Dim cell As Cell = ActiveSheet.Cells(i, 0)
                cell.Value = ReportSettings(i)
                cell.Alignment.Horizontal = SpreadsheetHorizontalAlignment.Left
                cell.Alignment.WrapText = False
                cell.Font.Name = GetFontFamily(False)
                ' Title lines use 80 percent of the base font size. Their cells get a narrow
                ' column width and do not wrap, so long text spills across empty neighbouring
                ' cells.
                cell.Font.Size = GetFontSize(False) * 0.8
                cell.ColumnWidthInCharacters = 5
                If Not ShowDetailedParams Then
                    ActiveSheet.Rows.Hide(cell.RowIndex, cell.RowIndex)
                End If
            Next

            If ReportSettings.Count > 0 Then
                ' The extra row is the spacer between the title lines and the report body. Two
                ' title lines give ParamsRowCount 3.
                ParamsRowCount = ReportSettings.Count + 1
            End If
            Dim CaptionRowNum As Integer = -1
            For reps As Integer = 0 To rep.RepRows.Count - 1
                ' Only the first table-caption row is remembered; the auto filter starts there.
                If rep.RepRows(reps).IsTableCaption AndAlso CaptionRowNum = -1 Then
                    CaptionRowNum = reps
                End If
                ' MyrepRowCounter advances in step with reps, so report row reps is written to
                ' sheet row reps + ParamsRowCount. The index reps is passed so CreateCell can look
                ' back at the whole RepRows entry.
                AddRepRow(rep.RepRows(reps), MyrepRowCounter + ParamsRowCount, reps)
                MyrepRowCounter = MyrepRowCounter + 1
            Next
            If CaptionRowNum <> -1 Then
                Try
                    Dim ColsNum As Integer = 0
                    ' The filter width is the sum of the caption row's column spans. For example,
                    ' spans 1, 2 and 1 give ColsNum 4, which covers columns A to D.
                    For i As Integer = 0 To rep.RepRows(CaptionRowNum).RowCells.Count - 1
                        ColsNum += rep.RepRows(CaptionRowNum).RowCells(i).ColumnSpan
                    Next
                    CaptionRowNum = CaptionRowNum + ParamsRowCount
                    ' The filter runs from the caption's sheet row to the last report row. For
                    ' example, caption index 2 with ParamsRowCount 3 and 10 report rows gives
                    ' sheet rows 5 to 12. Any failure leaves the sheet without a filter.
                    Dim r As Range = MyDocument.ActiveWorksheet.Range.FromLTRB(0, CaptionRowNum, ColsNum - 1, rep.RepRows.Count + ParamsRowCount - 1)
                    MyDocument.ActiveWorksheet.AutoFilter.Apply(r)
                Catch ex As Exception

                End Try

            End If
            MyDocument.Document.DocumentSettings.Calculation.Mode = CalculationMode.Manual
            MyDocument.ActiveWorksheet.PrintOptions.AutoPageBreaks = False
            If ReportSettings.Count > 0 AndAlso Not ShowDetailedParams Then
                ' Hides rows 0 through UBound + 1, which covers all the title lines and the spacer
                ' row. Two title lines hide rows 0 to 2.
                ActiveSheet.Rows.Hide(0, UBound(ReportSettings) + 1)
            End If
            If MyReport.UnmovableHeaderLinesCount > 0 OrElse ParamsRowCount > 0 Then
                ' The argument is the offset of the last frozen row from the top. This is why one
                ' is subtracted from the total count. For example, 2 header lines with
                ' ParamsRowCount 3 give 4, so rows 0 to 4 stay fixed while scrolling.
                MyDocument.ActiveWorksheet.FreezeRows(MyReport.UnmovableHeaderLinesCount - 1 + ParamsRowCount)
            End If
            SetBarStates()
            MyDocument.ActiveWorksheet.ActiveView.ShowGridlines = False
            ' Protection makes the locked report cells read-only. It is also the condition most
            ' report-row handlers check before acting.
            MyDocument.ActiveWorksheet.Protect("", CType(2079, WorksheetProtectionPermissions))
            SetCaption()
            ' Applies print settings to the sheet just filled, by its index.
            SetPrintSettings(ActiveSheet.Index)
        Finally
            MyDocument.Document.EndUpdate()
        End Try
    End Sub
    ''' <summary>
    ''' Shared entry point that shows a file dialog. It loads the chosen workbook into a new panel
    ''' and shows it. Cancelling does nothing.
    ''' </summary>
    Public Shared Sub OpenFile()
        Dim dialog As New Microsoft.Win32.OpenFileDialog()
        dialog.FileName = ""
        dialog.DefaultExt = ".xlsx"
        dialog.Filter = "Excel documents (.xls)|*.xls;*.xlsx;*.xlsm"
        Dim res As Boolean? = dialog.ShowDialog()
        If res.GetValueOrDefault Then
            Dim filename As String = dialog.FileName
            Dim MyOwnSPS As New AsSpreadSheet
            MyOwnSPS.LoadFile(filename)
            MyOwnSPS.Show()
        End If
    End Sub
    ''' <summary>
    ''' The format is chosen from the file extension. After loading, custom functions are registered
    ''' on the new workbook, so a file loaded into an already-shown panel also gets them.
    ''' </summary>
    Public Sub LoadFile(ByVal FilePath As String)
        Dim oFile As FileInfo = New FileInfo(FilePath)
        Dim format As DevExpress.Spreadsheet.DocumentFormat
        ' The match ignores case. Any other extension is read as Xls.
        Select Case oFile.Extension.ToLowerInvariant()
            Case ".xlsx"
                format = DevExpress.Spreadsheet.DocumentFormat.Xlsx
            Case ".xlsm"
                format = DevExpress.Spreadsheet.DocumentFormat.Xlsm
            Case Else
                format = DevExpress.Spreadsheet.DocumentFormat.Xls
        End Select
        MyDocument.LoadDocument(FilePath, format)
        HostingEnvironment().InitSpreadsheetFunctions(MyDocument.ActiveWorksheet.Workbook.CustomFunctions)
    End Sub

    Public Function ActiveSheet() As Worksheet
        Return MyDocument.ActiveWorksheet
    End Function

    Public Function GetSpreadSheetControl() As SpreadsheetControl
        Return MyDocument
    End Function
    ''' <summary>
    ''' With index -1 the active sheet is used. Scale, page breaks, paper, margins and footers come
    ''' from a freshly built PrintInfo. The print range is then set from the current selection or,
    ''' for report sheets, from the parameter rows setting.
    ''' </summary>
    Public Sub SetPrintSettings(Optional ByVal index As Integer = -1)
        Dim sheet As Worksheet
        If index = -1 Then
            sheet = ActiveSheet()
        Else
            sheet = MyDocument.Document.Worksheets(index)
        End If
        sheet.PrintOptions.PageOrder = PageOrder.DownThenOver
        ' Protected report sheets get print settings named after the report; every other sheet
        ' shares one generic name.
        If IsRepViewerBased AndAlso sheet.IsProtected Then
            ReportPrintInfo = New PrintInfo("SPS_" & MyReport.ReportName)
        Else
            ReportPrintInfo = New PrintInfo("SPS_")
        End If

        Dim TmpPrintInfo As New PrintInfo("")

        ReportPrintInfo.PrintASInfo = TmpPrintInfo.PrintASInfo

        With sheet
            .PrintOptions.AutoPageBreaks = False
            .PrintOptions.Scale = ReportPrintInfo.ScalePercent
            If IsRepViewerBased AndAlso sheet.IsProtected Then
                ' When the report's page breaks are enabled, they replace automatic breaks.
                ' Otherwise manual breaks are removed and automatic paging takes over.
                If ReportPrintInfo.EnablePageBreaks Then
                    FillPageBreaks()
                    MyDocument.ActiveWorksheet.PrintOptions.AutoPageBreaks = False
                Else
                    ActiveSheet.HorizontalPageBreaks.Clear()
                    MyDocument.ActiveWorksheet.PrintOptions.AutoPageBreaks = True
                End If
            End If
            MyDocument.ActiveWorksheet.PrintOptions.PrintGridlines = ReportPrintInfo.ShowLines
            If Not IsNothing(.ActiveView) Then
                With .ActiveView
                    .PaperKind = Drawing.Printing.PaperKind.A4
                    .Orientation = If(ReportPrintInfo.PaperOrientation = "Landscape", DevExpress.Spreadsheet.PageOrientation.Landscape, PageOrientation.Portrait)
                    .Margins.Left = ReportPrintInfo.MarginLeft * 100
                    .Margins.Right = ReportPrintInfo.MarginRight * 100
                    .Margins.Top = ReportPrintInfo.MarginTop * 100
                    .Margins.Bottom = ReportPrintInfo.MarginBottom * 100
                    .Margins.Header = 0
                End With
                Dim HeaderFooterOptions As WorksheetHeaderFooterOptions = MyDocument.ActiveWorksheet.HeaderFooterOptions
                With HeaderFooterOptions
                    .AlignWithMargins = True
                    ' The print date goes in the left footer of odd and even pages.
                    If ReportPrintInfo.PrintDate Then
                        .EvenFooter.Left = DateExtension.FormatDDMMYY(Date.Now)
                        .OddFooter.Left = DateExtension.FormatDDMMYY(Date.Now)
                    End If
                    If ReportPrintInfo.PrintCompanyName Then
                        Dim CompName As String = HostingEnvironment.BOS.CoreParams.CompanyName
                    End If
                    If ReportPrintInfo.PrintPageNumbers Then
                        ' &P and &N are the spreadsheet footer codes for the current page and the
                        ' page count, so a page prints as "Page 2 of 5".
                        .FirstFooter.Right = String.Format("Page {0} of {1}", "&P", "&N")
                        .OddFooter.Right = String.Format("Page {0} of {1}", "&P", "&N")
                        .EvenFooter.Right = String.Format("Page {0} of {1}", "&P", "&N")
                    End If
                End With
            End If
        End With
        Dim ws As Worksheet = ActiveSheet()
        Dim usedRange As Range = ws.GetUsedRange()
        Dim selectedRanges As IList(Of Range) = ws.GetSelectedRanges()
        Dim isMultiSelection As Boolean = False
        ' A selection counts as multiple when any selected range, merged ranges skipped, differs
        ' from the active cell's reference. For example, clicking inside a merged report cell
        ' alone does not count.
        For Each selRange As Range In selectedRanges
            If Not selRange.IsMerged Then
                If selRange.GetReferenceA1 <> ws.SelectedCell.GetReferenceA1 Then
                    isMultiSelection = True
                    Exit For
                End If
            End If
        Next selRange
        If isMultiSelection Then
            ActiveSheet().ClearPrintRange()
            ' Each selected range is clipped to the used range and added as its own print area.
            ' Ranges lying wholly outside the used content are dropped.
            For Each selRange As Range In selectedRanges
                Dim printRange As Range = usedRange.Intersect(selRange)
                If Not IsNothing(printRange) Then
                    ActiveSheet().AddPrintRange(printRange)
                End If
            Next selRange
        Else
            ' With a single-cell selection on a protected report sheet, the print range covers the
            ' whole used width. With DoNotPrint it starts at the spacer row ParamsRowCount - 1,
            ' which skips the title lines; otherwise it starts at row 0. In every other case the
            ' print range is left as it was.
            If IsRepViewerBased AndAlso ActiveSheet.IsProtected Then
                If ParamsRowCount > 0 Then
                    If ReportPrintInfo.PrintHeader = "DoNotPrint" Then
                        ActiveSheet.SetPrintRange(ActiveSheet.GetUsedRange.Intersect(ActiveSheet.Range.FromLTRB(0, ParamsRowCount - 1, usedRange.RightColumnIndex, usedRange.BottomRowIndex)))
                    Else
                        ActiveSheet.SetPrintRange(ActiveSheet.Range.FromLTRB(0, 0, usedRange.RightColumnIndex, usedRange.BottomRowIndex))
                    End If
                    Exit Sub
                End If
            End If
        End If


    End Sub
    ''' <summary>
    ''' Largest number of cells seen in any report row. It only ever grows.
    ''' </summary>
    Public Property MaxColumnsCount As Integer = 1
    ''' <summary>
    ''' Widths and styles are resolved before any cell is written. Each cell then starts at the
    ''' running sum of the previous spans, so spans 2, 1 and 3 place cells at columns 0, 2 and 3. At
    ''' n = 0 the running sum is still 0, so both branches agree.
    ''' </summary>
    Private Sub AddRepRow(ByVal repRow As AsRepRow, ByVal rownum As Integer, RowInfoNum As Integer)
        Dim RowCells As List(Of AsRepRowCell) = repRow.RowCells
        GetRowSizeAndStyle(repRow)
        Dim TotalColumnSpan As Integer = 0
        If RowCells.Count > MaxColumnsCount Then MaxColumnsCount = RowCells.Count
        For n = 0 To RowCells.Count - 1
            If n = 0 Then
                CreateCell(rownum, RowCells(n), n, RowInfoNum)
            Else
                CreateCell(rownum, RowCells(n), TotalColumnSpan, RowInfoNum)
            End If
            TotalColumnSpan = TotalColumnSpan + RowCells(n).ColumnSpan
        Next
    End Sub
    ''' <summary>
    ''' Width units here are multiplied by 3.1 in CreateCell to get the sheet column width. A text
    ''' column with default width therefore becomes 775.
    ''' </summary>
    Private Function DefaultColWidth(ByVal style As AsRepColStyle) As Double
        Select Case style
            Case AsRepColStyle.TextStyle
                Return 250
            Case AsRepColStyle.CurrencyStyle
                Return 50
            Case AsRepColStyle.BooleanStyle
                Return 50
            Case AsRepColStyle.DateStyle
                Return 80
            Case Else
                Return 50
        End Select
    End Function

    ''' <summary>
    ''' Runs FormatRow first, so later cell formatting sees the row's font values. When the row's
    ''' block has a table definition, cell widths are rebuilt from the column definitions. Otherwise
    ''' each cell keeps its own width or takes the default for its value style.
    ''' </summary>
    Private Sub GetRowSizeAndStyle(ByVal repRow As AsRepRow)
        FormatRow(repRow)
        Dim RowCells As List(Of AsRepRowCell) = repRow.RowCells
        If MyReport.TablesDefs.ContainsKey(repRow.BlockName) Then
            Dim TD As AsRepTableDef = MyReport.TablesDefs(repRow.BlockName)
            For i As Integer = 0 To RowCells.Count - 1
                ' Widths are reset and spans forced to at least 1 so the sums below start from
                ' zero. A cell with span 0 still takes one column.
                RowCells(i).WidthD = 0
                If RowCells(i).ColumnSpan < 1 Then RowCells(i).ColumnSpan = 1

            Next
            Dim ColNum As Integer = 0
            For i As Integer = 0 To RowCells.Count - 1
                ' A cell's width is the sum of the columns it spans, with the style default used
                ' for zero-width definitions. For example, a span of 2 over a text column with
                ' width 0 and a column of width 60 gives 250 + 60 = 310. ColumnDefinitions must
                ' have an entry for every spanned column.
                For n As Integer = ColNum To ColNum + RowCells(i).ColumnSpan - 1
                    If TD.ColumnDefinitions(n).WidthD = 0 Then
                        RowCells(i).WidthD += DefaultColWidth(TD.ColumnDefinitions(n).ValuesStyle)
                    Else
                        RowCells(i).WidthD += TD.ColumnDefinitions(n).WidthD
                    End If
                Next
                ' Style defaults come from the first column the cell covers.
                FormatCell(RowCells(i), TD.ColumnDefinitions(ColNum), repRow)

                ' Spans are at least 1 here, so both branches advance ColNum by the cell's span.
                If RowCells(i).ColumnSpan > 1 Then
                    ColNum = ColNum + RowCells(i).ColumnSpan
                Else
                    ColNum = ColNum + 1
                End If
            Next
        Else
            For i As Integer = 0 To RowCells.Count - 1
                If RowCells(i).WidthD = 0 Then
                    RowCells(i).WidthD = DefaultColWidth(RowCells(i).ValueStyle)
                End If
                FormatCell(RowCells(i), repRow)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Copies the row's own FontStyle, FontWeight and FontSize entries from its style collection
    ''' onto the row's properties.
    ''' </summary>
    Private Sub FormatRow(ByVal RepRow As AsRepRow)
        With RepRow
            If RepRow.StyleCollection.ContainsKey("FontStyle") Then
                .FontStyle = RepRow.StyleCollection("FontStyle")
            End If
            If RepRow.StyleCollection.ContainsKey("FontWeight") Then
                .FontWeight = RepRow.StyleCollection("FontWeight")
            End If
            If RepRow.StyleCollection.ContainsKey("FontSize") Then
                .FontSize = RepRow.StyleCollection("FontSize")
            End If
            Select Case RepRow.RowType
                Case AsRepRowType.Cells
                    Dim CellsCount As Integer = RepRow.RowCells.Count
            End Select
        End With
    End Sub
    ''' <summary>
    ''' FontStyle and FontWeight return Normal before the row style is looked at, so only FontSize
    ''' reaches the Select. There every row style gives 10. Any other key returns Nothing.
    ''' </summary>
    Private Function DefaultRowFormat(ByVal RepRow As AsRepRow, ByVal FormatKey As String) As Object
        Dim fSize As Integer = 10
        If FormatKey = "FontStyle" Then
            Return FontStyles.Normal
        End If
        If FormatKey = "FontWeight" Then
            Return FontWeights.Normal
        End If
        Select Case RepRow.RowStyle
            Case AsRepRowStyle.CaptionRow
                Select Case FormatKey
                    Case "FontWeight"
                        Return FontWeights.Bold
                    Case "FontSize"
                        Return fSize
                End Select
            Case AsRepRowStyle.TableColumnsHeader
                Select Case FormatKey
                    Case "FontWeight"
                        Return FontWeights.Bold
                    Case "FontSize"
                        Return fSize
                End Select
            Case Else
                Select Case FormatKey
                    Case "FontWeight"
                        Return FontWeights.Normal
                    Case "FontSize"
                        Return fSize
                End Select
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' The innermost With is the cell, so each leading dot refers to RepRowCell. For each property
    ''' the cell's own style entry wins. Next comes the row entry, used for fonts only. After that
    ''' the column's Caption or Data entry applies, chosen by IsTableCaption. The last fallback is a
    ''' default applied when the cell's style collection still lacks the key.
    ''' </summary>
    Private Sub FormatCell(ByVal RepRowCell As AsRepRowCell, ByVal RepColumn As AsRepColumn, ByVal RepRow As AsRepRow)
        With RepColumn
            With RepRow
                With RepRowCell
                    If Not .StyleCollection.ContainsKey("Alignment") Then
                        If RepRow.IsTableCaption Then
                            If RepColumn.StyleCollection.ContainsKey("CaptionAlignment") Then
                                .Alignment = RepColumn.StyleCollection("CaptionAlignment")
                            End If
                        Else
                            If RepColumn.StyleCollection.ContainsKey("DataAlignment") Then
                                .Alignment = RepColumn.StyleCollection("DataAlignment")
                            End If
                        End If
                    End If

                    ' Alignment has no row-level source; the default is Left.
                    If Not .StyleCollection.ContainsKey("Alignment") Then
                        .Alignment = TextAlignment.Left
                    End If

                    If Not .StyleCollection.ContainsKey("FontWeight") Then
                        If RepRow.StyleCollection.ContainsKey("FontWeight") Then
                            .FontWeight = RepRow.StyleCollection("FontWeight")
                        ElseIf RepRow.IsTableCaption Then
                            If RepColumn.StyleCollection.ContainsKey("CaptionFontWeight") Then
                                .FontWeight = RepColumn.StyleCollection("CaptionFontWeight")
                            End If
                        Else
                            If RepColumn.StyleCollection.ContainsKey("DataFontWeight") Then
                                .FontWeight = RepColumn.StyleCollection("DataFontWeight")
                            End If
                        End If
                    End If
                    If Not .StyleCollection.ContainsKey("FontWeight") Then
                        .FontWeight = DefaultRowFormat(RepRow, "FontWeight")
                    End If

                    If Not .StyleCollection.ContainsKey("FontStyle") Then
                        If RepRow.StyleCollection.ContainsKey("FontStyle") Then
                            .FontStyle = RepRow.StyleCollection("FontStyle")
                        ElseIf RepRow.IsTableCaption Then
                            If RepColumn.StyleCollection.ContainsKey("CaptionFontStyle") Then
                                .FontStyle = RepColumn.StyleCollection("CaptionFontStyle")
                            End If
                        Else
                            If RepColumn.StyleCollection.ContainsKey("DataFontStyle") Then
                                .FontStyle = RepColumn.StyleCollection("DataFontStyle")
                            End If
                        End If
                    End If
                    If Not .StyleCollection.ContainsKey("FontStyle") Then
                        .FontStyle = DefaultRowFormat(RepRow, "FontStyle")
                    End If

                    If Not .StyleCollection.ContainsKey("FontSize") Then
                        If RepRow.StyleCollection.ContainsKey("FontSize") Then
                            .FontSize = RepRow.StyleCollection("FontSize")
                        ElseIf RepRow.IsTableCaption Then
                            If RepColumn.StyleCollection.ContainsKey("CaptionFontSize") Then
                                .FontSize = RepColumn.StyleCollection("CaptionFontSize")
                            End If
                        Else
                            If RepColumn.StyleCollection.ContainsKey("DataFontSize") Then
                                .FontSize = RepColumn.StyleCollection("DataFontSize")
                            End If
                        End If
                    End If
                    If Not .StyleCollection.ContainsKey("FontSize") Then
                        .FontSize = DefaultRowFormat(RepRow, "FontSize")
                    End If

                    If Not .StyleCollection.ContainsKey("CurrencyLen") Then
                        If RepColumn.StyleCollection.ContainsKey("CurrencyLen") Then
                            .CurrencyLen = RepColumn.StyleCollection("CurrencyLen")
                        End If
                    End If
                    ' Currency defaults are length 16 and precision 2 when neither the cell nor
                    ' the column provides them.
                    If Not .StyleCollection.ContainsKey("CurrencyLen") Then
                        .CurrencyLen = 16
                    End If

                    If Not .StyleCollection.ContainsKey("CurrencyPrecision") Then
                        If RepColumn.StyleCollection.ContainsKey("CurrencyPrecision") Then
                            .CurrencyPrecision = RepColumn.StyleCollection("CurrencyPrecision")
                        End If
                    End If
                    If Not .StyleCollection.ContainsKey("CurrencyPrecision") Then
                        .CurrencyPrecision = 2
                    End If

                    ' Borders are taken from the column only when the cell has none. There is no
                    ' default, so the cell may stay without borders.
                    If IsNothing(.Borders) OrElse .Borders.Count = 0 Then
                        If RepRow.IsTableCaption Then
                            If RepColumn.StyleCollection.ContainsKey("CaptionBorders") Then
                                .Borders = RepColumn.StyleCollection("CaptionBorders")
                            End If
                        Else
                            If RepColumn.StyleCollection.ContainsKey("DataBorders") Then
                                .Borders = RepColumn.StyleCollection("DataBorders")
                            End If
                        End If
                    End If

                    If Not .StyleCollection.ContainsKey("BackgroundColor") Then
                        If RepRow.IsTableCaption Then
                            If RepColumn.StyleCollection.ContainsKey("CaptionBackgroundColor") Then
                                .BackGround = RepColumn.StyleCollection("CaptionBackgroundColor")
                            End If
                        Else
                            If RepColumn.StyleCollection.ContainsKey("DataBackgroundColor") Then
                                .BackGround = RepColumn.StyleCollection("DataBackgroundColor")
                            End If
                        End If
                    End If
                    If Not .StyleCollection.ContainsKey("BackgroundColor") Then
                        ' Background defaults to transparent and foreground to Nothing. CreateCell
                        ' skips the font color when the foreground carries no color context.
                        .BackGround = System.Windows.Media.Colors.Transparent
                    End If

                    If Not .StyleCollection.ContainsKey("ForeGroundColor") Then
                        If RepRow.IsTableCaption Then
                            If RepColumn.StyleCollection.ContainsKey("CaptionForegroundColor") Then
                                .ForeGround = RepColumn.StyleCollection("CaptionForegroundColor")
                            End If
                        Else
                            If RepColumn.StyleCollection.ContainsKey("DataForegroundColor") Then
                                .ForeGround = RepColumn.StyleCollection("DataForegroundColor")
                            End If
                        End If
                    End If
                    If Not .StyleCollection.ContainsKey("ForeGroundColor") Then
                        .ForeGround = Nothing
                    End If

                End With
            End With
        End With
    End Sub
    ''' <summary>
    ''' Used when the row's block has no table definition. The order is the cell's style, then the
    ''' row's style collection, then DefaultRowFormat. Alignment falls back to Left.
    ''' </summary>
    Private Sub FormatCell(ByVal RepRowCell As AsRepRowCell, ByVal RepRow As AsRepRow)
        With RepRow
            With RepRowCell
                If Not .StyleCollection.ContainsKey("Alignment") Then
                    .Alignment = TextAlignment.Left
                End If

                If Not .StyleCollection.ContainsKey("FontWeight") Then
                    If RepRow.StyleCollection.ContainsKey("FontWeight") Then
                        .FontWeight = RepRow.StyleCollection("FontWeight")
                    Else
                        .FontWeight = DefaultRowFormat(RepRow, "FontWeight")
                    End If
                End If

                If Not .StyleCollection.ContainsKey("FontStyle") Then
                    If RepRow.StyleCollection.ContainsKey("FontStyle") Then
                        .FontStyle = RepRow.StyleCollection("FontStyle")
                    Else
                        .FontStyle = DefaultRowFormat(RepRow, "FontStyle")
                    End If
                End If

                If Not .StyleCollection.ContainsKey("FontSize") Then
                    If RepRow.StyleCollection.ContainsKey("FontSize") Then
                        .FontSize = RepRow.StyleCollection("FontSize")
                    Else
                        .FontSize = DefaultRowFormat(RepRow, "FontSize")
                    End If
                End If
            End With
        End With
    End Sub
    ''' <summary>
    ''' Converts the theme's active row brush from a media color to a drawing color for the
    ''' spreadsheet API. The brush must be a SolidColorBrush, or the cast throws.
    ''' </summary>
    Private Function GetColor() As Drawing.Color
        Dim c As System.Windows.Media.Color = CType(GetActiveRowBrush(), System.Windows.Media.SolidColorBrush).Color
        Return Drawing.Color.FromArgb(c.A, c.R, c.G, c.B)
    End Function
    ''' <summary>
    ''' The target range covers ColumnSpan columns of one sheet row starting at cellnum. Wider cells
    ''' are merged and recorded in MergedRanges before borders, value and formatting are applied.
    ''' </summary>
    Private Sub CreateCell(ByVal rownum As Integer, ByVal Cell As AsRepRowCell, ByVal cellnum As Integer, ByVal RowInfoNum As Integer)
        Dim Sheet As Worksheet = MyDocument.ActiveWorksheet
        Dim MergerCells As DevExpress.Spreadsheet.Range = Sheet.Range.FromLTRB(cellnum, rownum, cellnum + Cell.ColumnSpan - 1, rownum)
        If Cell.ColumnSpan > 1 Then
            MergerCells.Merge(DevExpress.Spreadsheet.MergeCellsMode.Default)
            MergedRanges.Add(MergerCells)
        End If
        If Not IsNothing(Cell.Borders) AndAlso Cell.Borders.Count > 0 Then
            ' AllBorders draws medium white lines on all four sides and fills the range with the
            ' theme color. Otherwise only the first single side found, checked in the order left,
            ' top, right, bottom, gets a medium line in the theme color.
            If Cell.Borders.Contains(BorderType.AllBorders) Then
                With MergerCells.Formatting.Borders
                    .BottomBorder.Color = Drawing.Color.White
                    .BottomBorder.LineStyle = BorderLineStyle.Medium
                    .LeftBorder.Color = Drawing.Color.White
                    .LeftBorder.LineStyle = BorderLineStyle.Medium
                    .TopBorder.Color = Drawing.Color.White
                    .TopBorder.LineStyle = BorderLineStyle.Medium
                    .RightBorder.Color = Drawing.Color.White
                    .RightBorder.LineStyle = BorderLineStyle.Medium
                End With
                MergerCells.FillColor = GetColor()
            ElseIf Cell.Borders.Contains(BorderType.LeftBorder) Then
                With MergerCells.Formatting.Borders
                    .LeftBorder.Color = GetColor()
                    .LeftBorder.LineStyle = BorderLineStyle.Medium
                End With
            ElseIf Cell.Borders.Contains(BorderType.TopBorder) Then
                With MergerCells.Formatting.Borders
                    .TopBorder.Color = GetColor()
                    .TopBorder.LineStyle = BorderLineStyle.Medium
                End With
            ElseIf Cell.Borders.Contains(BorderType.RightBorder) Then
                With MergerCells.Formatting.Borders
                    .RightBorder.Color = GetColor()
                    .RightBorder.LineStyle = BorderLineStyle.Medium
                End With
            ElseIf Cell.Borders.Contains(BorderType.BottomBorder) Then
                With MergerCells.Formatting.Borders
                    .BottomBorder.Color = GetColor()
                    .BottomBorder.LineStyle = BorderLineStyle.Medium
                End With
            End If
        End If
        If Cell.ColumnSpan > 1 Then
            ' After merging, the value and formatting are written through the top-left cell of the
            ' merged range.
            MergerCells = Sheet.Cells(rownum, cellnum)
        End If
        If Cell.ValueStyle = AsRepColStyle.CurrencyStyle AndAlso IsNumeric(Cell.sValue) Then
            ' Precision is the number of characters after the first dot in ValueToString. For
            ' example, "1234.50" gives 2 and the format "#,##0.00;[Red](#,##0.00)". Text with no
            ' dot gives 0.
            Dim DelimPos As Integer = InStr(Cell.ValueToString, ".")
            Dim DotPrecision As Integer
            If DelimPos > 0 Then
                DotPrecision = Len(Mid(Cell.ValueToString, DelimPos + 1))
            Else
                DotPrecision = 0
            End If
            MergerCells.Formatting.NumberFormat = GetExcelNumberFormatByPrecision(DotPrecision)

            MergerCells.Value = CDec(Cell.sValue).CurrencyFormat(16, DotPrecision)

            MergerCells.Formatting.Alignment.Horizontal = DevExpress.Spreadsheet.SpreadsheetHorizontalAlignment.Right
            MergerCells.Formatting.Alignment.WrapText = False
        ElseIf Cell.ValueStyle = AsRepColStyle.DateStyle And IsDate(Cell.sValue) Then
            MergerCells.Value = CDate(Cell.sValue)
            MergerCells.Formatting.Alignment.Horizontal = DevExpress.Spreadsheet.SpreadsheetHorizontalAlignment.Left
            MergerCells.Formatting.Alignment.WrapText = False
            MergerCells.Formatting.NumberFormat = "dd/mm/yy"

        ElseIf Cell.ValueStyle = AsRepColStyle.BooleanStyle Then
            ' Boolean cells show Yes or No, centred.
            MergerCells.Value = If(CBool(Cell.sValue), "Yes", "No")
            MergerCells.Formatting.Alignment.Horizontal = DevExpress.Spreadsheet.SpreadsheetHorizontalAlignment.Center
            MergerCells.Formatting.Alignment.WrapText = False
        Else
            MergerCells.Value = CStr(Cell.sValue)
            Select Case Cell.Alignment
                Case TextAlignment.Center
                    MergerCells.Formatting.Alignment.Horizontal = DevExpress.Spreadsheet.SpreadsheetHorizontalAlignment.Center
                Case TextAlignment.Left
                    MergerCells.Formatting.Alignment.Horizontal = DevExpress.Spreadsheet.SpreadsheetHorizontalAlignment.Left
                Case TextAlignment.Right
                    MergerCells.Formatting.Alignment.Horizontal = DevExpress.Spreadsheet.SpreadsheetHorizontalAlignment.Right
                Case TextAlignment.Justify
                    MergerCells.Formatting.Alignment.Horizontal = DevExpress.Spreadsheet.SpreadsheetHorizontalAlignment.Justify
                Case Else
                    MergerCells.Formatting.Alignment.Horizontal = DevExpress.Spreadsheet.SpreadsheetHorizontalAlignment.Center
            End Select
            ' Text wraps only in rows with several cells when the cell spans one column.
            ' Single-cell rows and merged cells stay on one line.
            If MyReport.RepRows(RowInfoNum).RowCells.Count = 1 OrElse Cell.ColumnSpan > 1 Then
                MergerCells.Formatting.Alignment.WrapText = False
            Else
                MergerCells.Formatting.Alignment.WrapText = True
            End If

        End If

        If Not IsNothing(Cell.ForeGround.ColorContext) Then
            MergerCells.Formatting.Font.Color = Drawing.Color.FromArgb(Cell.ForeGround.A, Cell.ForeGround.R, Cell.ForeGround.G, Cell.ForeGround.B)
        End If
        MergerCells.Formatting.Font.Size = Cell.FontSize
        Dim MyFontSymbolWidth As Decimal = 3.1D
        ' Bold cells and every cell of a table-caption row are drawn bold at 90 percent of the
        ' cell's font size. For example, size 10 becomes 9.
        If Cell.FontWeight = FontWeights.Bold Or MyReport.RepRows(RowInfoNum).IsTableCaption Then
            MergerCells.Formatting.Font.Bold = True
            MergerCells.Formatting.Font.Size = Cell.FontSize * 0.9
        End If
        If Cell.FontStyle = FontStyles.Italic Then
            MergerCells.Formatting.Font.Italic = True
        End If
        MergerCells.Formatting.Alignment.Vertical = DevExpress.Spreadsheet.SpreadsheetVerticalAlignment.Center

        If MyReport.RepRows(RowInfoNum).RowCells.Count > 1 Then
            ' Column widths are set only from rows with several cells and only by single-span
            ' cells. A column widens and never narrows, except on sheet row 0, where the width is
            ' set whatever it was. For example, WidthD 310 gives width 961.
            If MergerCells.TopRowIndex = 0 OrElse MergerCells.Worksheet.Columns(MergerCells.LeftColumnIndex).Width < Cell.WidthD * MyFontSymbolWidth Then
                If Cell.ColumnSpan = 1 Then
                    MergerCells.Worksheet.Columns(MergerCells.LeftColumnIndex).Width = Cell.WidthD * MyFontSymbolWidth
                End If
            End If
        End If
        MergerCells.Formatting.Font.Name = GetFontFamily(False)
        ' Locking every written cell makes report content read-only once FillReport protects the
        ' sheet, while the rest of the sheet stays editable.
        MergerCells.Formatting.Protection.Locked = True
    End Sub
    ''' <summary>
    ''' Rebuilds the cell context menu for the report row under the selected cell. The report's own
    ''' enabled actions are added as proxy items. On read-only cells every built-in item except Copy
    ''' is hidden.
    ''' </summary>
    Private Sub ShowSPSMenu(sender As Object, e As DevExpress.Xpf.Spreadsheet.Menu.PopupMenuShowingEventArgs)
        If IsRepViewerBased AndAlso ActiveSheet.IsProtected AndAlso e.MenuType = DevExpress.Xpf.Spreadsheet.SpreadsheetMenuType.Cell Then
            ' Sheet rows are report rows shifted down by ParamsRowCount. Example: 2 title lines
            ' give ParamsRowCount 3, so sheet row 5 is RepRows(2). A title or spacer row above the
            ' report rows, or a row past the last one, leaves the built-in menu untouched.
            Dim RepLineIndex As Integer = MyDocument.Document.Worksheets.ActiveWorksheet.SelectedCell.TopRowIndex - ParamsRowCount
            If RepLineIndex < 0 OrElse RepLineIndex > MyReport.RepRows.Count - 1 Then Exit Sub
            Dim IsReadOnly As Boolean = False
            ' Report cells are always locked by CreateCell, so on a report sheet this is normally
            ' true for cells written by the fill.
            If MyDocument.ActiveWorksheet.SelectedCell.Formatting.Protection.Locked Then
                IsReadOnly = True
            End If
            ' The report builds its context menu for the row's hidden data, and the built menu is
            ' then read from ReportContextMenu.
            MyReport.Report.GetContextMenu(MyReport.RepRows(RepLineIndex).HiddenData)
            Dim repcm As DevExpress.Xpf.Bars.PopupMenu = MyReport.ReportContextMenu
            Dim f As BarItemLinkBase

            For Each f In e.Menu.ItemLinks.ToList()
                Try
                    If Not IsNothing(TryCast(f, BarItemLink)) Then
                        ' Proxy items from an earlier menu are removed. On read-only cells,
                        ' built-in items other than Copy are hidden. The remaining items are made
                        ' visible again, so a previous hiding does not persist.
                        If Not IsNothing(CType(f, BarItemLink).Item.CategoryName) AndAlso CType(f, BarItemLink).Item.CategoryName = "AS Items" Then
                            e.Menu.ItemLinks.Remove(f)
                        ElseIf IsReadOnly AndAlso Not IsNothing(CType(f, BarItemLink).Item.CategoryName) AndAlso
                            CType(f, BarItemLink).Item.CategoryName <> "AS Items" Then
                            If CType(f, BarItemLink).Item.Content.ToString <> "Copy" Then
                                f.IsVisible = False
                            ElseIf Not IsReadOnly Then
                                f.IsVisible = True
                            End If
                        Else
                            f.IsVisible = True
                        End If
                    End If
                Catch ex As Exception

                End Try
            Next f
            ' Proxy bar items from earlier menus are detached and removed, so they don't pile up
            ' in the BarManager.
            For Each oldItem As BarItem In BarManager.Items.Where(Function(it) it.CategoryName = "AS Items").ToList()
                RemoveHandler oldItem.ItemClick, AddressOf ExecMenuFunction
                BarManager.Items.Remove(oldItem)
            Next
            ' Rows without hidden data get no report actions. Otherwise each enabled report button
            ' is mirrored with its glyph and caption, and Tag keeps the original so
            ' ExecMenuFunction can click it.
            If Not IsNothing(MyReport.RepRows(RepLineIndex).HiddenData) Then
                For Each a As BarItemLinkBase In repcm.ItemLinks
                    Dim bb As BarButtonItem = TryCast(CType(a, BarItemLink).Item, BarButtonItem)
                    If Not IsNothing(bb) Then
                        If bb.IsEnabled Then
                            Dim bbitem As New BarButtonItem
                            bbitem.Glyph = bb.Glyph
                            bbitem.Content = bb.Content
                            AddHandler bbitem.ItemClick, AddressOf ExecMenuFunction
                            bbitem.Tag = bb
                            bbitem.CategoryName = "AS Items"
                            BarManager.Items.Add(bbitem)
                            e.Menu.ItemLinks.Add(bbitem.CreateLink)
                        End If
                    End If
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' The report's active row is set from the selected sheet row before the original button is
    ''' clicked, so the action targets the row under the cursor. For example, sheet row 7 with
    ''' ParamsRowCount 3 selects report row 4.
    ''' </summary>
    Private Sub ExecMenuFunction(sender As Object, e As ItemClickEventArgs)
        If ActiveSheet.IsProtected Then
            Dim RealMenuItem As BarButtonItem = CType(CType(sender, BarButtonItem).Tag, BarButtonItem)
            If RealMenuItem Is Nothing Then Exit Sub
            MyReport.ActiveRow.ActiveRow = MyDocument.ActiveWorksheet.SelectedCell.TopRowIndex - ParamsRowCount
            RealMenuItem.PerformClick()
        End If
    End Sub
    ''' <summary>
    ''' In report mode the caption comes from the report and the tooltip from the report title. A
    ''' saved file name is appended in parentheses, for example "Sales(book.xlsx)", and the full
    ''' path is added to the tooltip.
    ''' </summary>
    Private Sub SetCaption()
        Dim r As Window = Settings.HostingEnvironment()
        If IsRepViewerBased Then
            Caption = MyReport.Report.Caption.ToString
            ToolTip = MyReport.ReportTitle
        Else
            Caption = ""
            ToolTip = ""
        End If
        If Not IsNothing(MyDocument.Options.Save.CurrentFileName) AndAlso MyDocument.Options.Save.CurrentFileName <> "" Then
            Dim fname As String = New FileInfo(MyDocument.Options.Save.CurrentFileName).Name
            Caption = Caption.ToString & "(" & fname & ")"
            If Not IsRepViewerBased Then
                ToolTip = MyDocument.Options.Save.CurrentFileName
            Else
                ToolTip = MyReport.ReportTitle & vbCrLf & MyDocument.Options.Save.CurrentFileName
            End If

        End If
    End Sub
    ''' <summary>
    ''' Report row indices that are keys in PageBreaks become horizontal breaks shifted by
    ''' ParamsRowCount. For example, a break at report row 10 with ParamsRowCount 3 goes before
    ''' sheet row 13.
    ''' </summary>
    Private Sub FillPageBreaks()
        With MyReport
            Dim x = .PageBreaks
            For counter As Integer = 0 To MyReport.RepRows.Count - 1
                If .PageBreaks.ContainsKey(counter) Then
                    MyDocument.ActiveWorksheet.HorizontalPageBreaks.Add(counter + ParamsRowCount)
                End If
            Next
        End With
    End Sub
    ''' <summary>
    ''' Precisions 1 to 4 get that many decimals; 0 or anything above 4 shows none. Negative values
    ''' appear red in parentheses in every case.
    ''' </summary>
    Private Function GetExcelNumberFormatByPrecision(ByVal Precision As Integer) As String
        Select Case Precision
            Case 1
                Return "#,##0.0;[Red](#,##0.0)"
            Case 2
                Return "#,##0.00;[Red](#,##0.00)"
            Case 3
                Return "#,##0.000;[Red](#,##0.000)"
            Case 4
                Return "#,##0.0000;[Red](#,##0.0000)"
            Case Else
                Return "#,##0;[Red](#,##0)"
        End Select
    End Function
    ''' <summary>
    ''' Double-clicking a cell on a protected report sheet runs the report's default function for
    ''' that row. The event is marked handled so the spreadsheet control doesn't act on the double
    ''' click as well.
    ''' </summary>
    Private Sub MyDocument_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles MyDocument.PreviewMouseDoubleClick
        If TypeOf (e.OriginalSource) Is Internal.CellControl AndAlso ActiveSheet.IsProtected AndAlso IsRepViewerBased Then
            Dim RepLineIndex As Integer = MyDocument.Document.Worksheets.ActiveWorksheet.SelectedCell.TopRowIndex - ParamsRowCount
            If RepLineIndex > MyReport.RepRows.Count - 1 Then Exit Sub
            MyReport.ActiveRow.ActiveRow = RepLineIndex
            MyReport.ExecDefaultFunction()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Sums the selected cells within the used range and shows the total in the host status bar.
    ''' Numbers count directly. Text counts when Decimal.TryParse reads it in the current culture.
    ''' For example, 5 and the text "2.5" give 7.50. Any exception reports 0.00.
    ''' </summary>
    Private Sub myFlowDocument_SelectionChanged(sender As Object, e As EventArgs) Handles MyDocument.SelectionChanged
        Try
            Dim summ As Decimal = 0

            Dim cellsCol As IEnumerable(Of Range) = (From map In MyDocument.GetSelectedRanges() Select map).Distinct

            Dim processedcellAddresses As New Dictionary(Of String, String)

            For Each cr As Range In cellsCol

                Dim ws As Worksheet = cr.Worksheet
                Dim ixCellRange As Range = ws.GetUsedRange().Intersect(cr)

                If Not IsNothing(ixCellRange) Then
                    For row As Integer = ixCellRange.TopRowIndex To ixCellRange.BottomRowIndex
                        For col As Integer = ixCellRange.LeftColumnIndex To ixCellRange.RightColumnIndex
                            ' The key combines the sheet name, row and column, so cells covered by
                            ' overlapping selected ranges are added only once.
                            Dim cellAddress As String = ws.Name & "R" & row & "C" & col
                            If Not processedcellAddresses.ContainsKey(cellAddress) Then
                                processedcellAddresses.Add(cellAddress, "")
                                Dim val As CellValue = ws.Cells(row, col).Value
                                If val.Type = CellValueType.Numeric Then
                                    summ = summ + val.NumericValue
                                ElseIf val.Type = CellValueType.Text Then
                                    Dim decvalue As Decimal
                                    If Decimal.TryParse(val.TextValue, decvalue) Then
                                        summ = summ + decvalue
                                    End If
                                End If
                            End If
                        Next col
                    Next row
                End If

            Next cr
            Settings.HostingEnvironment.StatusBarCurrentRow("Sum= " & summ.CurrencyFormat(20, 2))
        Catch ex As Exception
            Settings.HostingEnvironment.StatusBarCurrentRow("Sum= 0.00")
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Compares the control's current file name with the last one seen on each layout pass. A Save
    ''' As therefore updates the caption. Failures are logged with the first missing piece instead
    ''' of being raised.
    ''' </summary>
    Private Sub AsSpreadSheet_LayoutUpdated(sender As Object, e As EventArgs) Handles Me.LayoutUpdated
        Try
            If Not IsNothing(MyFileName) AndAlso MyDocument.Options.Save.CurrentFileName <> MyFileName Then
                MyFileName = MyDocument.Options.Save.CurrentFileName
                SetCaption()
            End If
        Catch ex As Exception
            Dim s As String = ""
            If IsNothing(MyDocument) Then
                s = "MyDocument Is Nothing"
            ElseIf IsNothing(MyDocument.Options) Then
                s = "Options Is Nothing"
            ElseIf IsNothing(MyDocument.Options.Save.CurrentFileName) Then
                s = "Save.CurrentFileName Is Nothing"
            Else
                s = "Set Caption failed"
            End If
            GibraltarLogWarning("AsSpreadSheet_LayoutUpdated", s & ": " & ex.Message, "System.Info")
        End Try

    End Sub

    ''' <summary>
    ''' Finds the ribbon inside the control and merges pages by the active panel. The Home page from
    ''' the panel resources gets localized captions. Each existing category's pages are moved into a
    ''' new category colored with the theme's active row color, and Home is placed first in the
    ''' first category.
    ''' </summary>
    Private Sub AsSpreadSheet_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim rb As RibbonControl = FindRibbon(MyDocument)
        Dim rp As RibbonPage
        If Not IsNothing(rb) Then
            rb.SelectedPageOnMerging = SelectedPageOnMerging.BasedOnActivePanel
            rp = Resources("RibbonPageHome")
            rp.Name = "RibbonPageHome"
            rp.Caption = UIResources.Home
            For i As Integer = 0 To rp.Groups.Count - 1
                Dim g As RibbonPageGroup = rp.Groups(i)
                Select Case g.Name
                    Case "RibbonPageGroupPrint"
                        g.Caption = UIResources.Print
                    Case "RibbonPageGroupDocument"
                        g.Caption = UIResources.Documents
                    Case "RibbonPageGroupRecords"
                        g.Caption = UIResources.Records
                    Case "RibbonPageGroupDataView"
                        g.Caption = UIResources.DataView
                End Select
            Next

            rp.IsSelected = True
            For i As Integer = 0 To rb.ActualCategories.Count - 1
                Dim it As New RibbonPageCategory
                it.Color = CType(GetActiveRowBrush(), System.Windows.Media.SolidColorBrush).Color
                Do While rb.ActualCategories(i).Pages.Count > 0
                    Dim rp1 As RibbonPage = rb.ActualCategories(i).Pages(0)
                    rb.ActualCategories(i).Pages.RemoveAt(0)
                    it.Pages.Add(rp1)
                Loop
                rb.Categories.Add(it)
            Next
            rb.ActualCategories(0).Pages.Insert(0, rp)
        End If
    End Sub
    ''' <summary>
    ''' Depth-first search of the visual tree that returns the first RibbonControl found. It returns
    ''' Nothing for a leaf element or when no descendant is a ribbon.
    ''' </summary>
    Public Shared Function FindRibbon(ByVal el As DependencyObject) As RibbonControl
        If System.Windows.Media.VisualTreeHelper.GetChildrenCount(el) = 0 Then
            Return Nothing
        End If
        For i As Integer = 0 To System.Windows.Media.VisualTreeHelper.GetChildrenCount(el) - 1
            Dim vis As DependencyObject = System.Windows.Media.VisualTreeHelper.GetChild(el, i)
            If Not IsNothing(TryCast(vis, RibbonControl)) Then
                Return CType(vis, RibbonControl)
            Else
                Dim rb As RibbonControl = FindRibbon(vis)
                If Not IsNothing(rb) Then
                    Return rb
                End If
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Ctrl+O, with Control as the only modifier, opens the options window and is consumed. Enter
    ''' on a protected report sheet runs the report's default function for the selected row, as a
    ''' double click does.
    ''' </summary>
    Private Sub AsSpreadSheet_PreviewKeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.PreviewKeyDown
        If e.Key = Key.O AndAlso Input.Keyboard.Modifiers = ModifierKeys.Control Then
            HostingEnvironment().ShowOptionsWindow(False)
            e.Handled = True
        ElseIf e.Key = Key.Enter OrElse e.Key = Key.Enter Then
            If ActiveSheet.IsProtected AndAlso IsRepViewerBased Then
                Dim RepLineIndex As Integer = MyDocument.Document.Worksheets.ActiveWorksheet.SelectedCell.TopRowIndex - ParamsRowCount
                If RepLineIndex > MyReport.RepRows.Count - 1 Then Exit Sub
                MyReport.ActiveRow.ActiveRow = RepLineIndex
                MyReport.ExecDefaultFunction()
                e.Handled = True
            End If
        End If
    End Sub

#Region "FileCommands"
    ''' <summary>
    ''' The page setup window is told which report it applies to, or an empty kind for plain sheets.
    ''' Print settings are reapplied only when the window returns True.
    ''' </summary>
    Private Sub ShowPrintOptions(sender As Object, e As ItemClickEventArgs)
        Dim wnd As New WndPageSetup
        If IsRepViewerBased AndAlso ActiveSheet.IsProtected Then
            wnd.ReportKind = MyReport.ReportName
        Else
            wnd.ReportKind = ""
        End If
        If wnd.ShowDialog Then
            SetPrintSettings()
        End If

    End Sub
    Private Sub bShowDataViewDialog_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bShowDataViewDialog.ItemClick
        ' The dialog button runs the callback when one was supplied.
        If ShowDialogSub IsNot Nothing Then ShowDialogSub.Invoke()
    End Sub
    Private Sub OpenFile(sender As Object, e As ItemClickEventArgs)
        ' Instance handler that forwards to the shared OpenFile, which opens the workbook in a new
        ' panel.
        OpenFile()
    End Sub

    Private Sub NewSpreadSheet(sender As Object, e As ItemClickEventArgs)
        ' Opens an empty workbook in a new panel, with no report attached.
        Dim ass As New AsSpreadSheet
        ass.Show()
    End Sub

    Private Sub MyDocument_UnhandledException(sender As Object, e As DevExpress.XtraSpreadsheet.SpreadsheetUnhandledExceptionEventArgs) Handles MyDocument.UnhandledException
        ' Shows the control's unhandled exception as a message and marks it handled so the control
        ' keeps running.
        MessageBox.Show(e.Exception.Message)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Hides or shows rows 0 through ParamsRowCount - 1, which are the title lines and the spacer
    ''' row, to match the detail checkbox.
    ''' </summary>
    Private Sub ShowReportParams(sender As Object, e As ItemClickEventArgs)
        If chkReportDetail.IsChecked Then
            If ParamsRowCount > 0 Then
                ActiveSheet.Rows.Unhide(0, ParamsRowCount - 1)
            End If
        Else
            If ParamsRowCount > 0 Then
                ActiveSheet.Rows.Hide(0, ParamsRowCount - 1)
            End If
        End If
    End Sub
    Private Sub RefreshReport(sender As Object, e As ItemClickEventArgs)
        If IsRepViewerBased Then
            MyReport.Refresh()
        End If
    End Sub

    Private Sub ShowDialog(sender As Object, e As ItemClickEventArgs)
        If IsRepViewerBased AndAlso MyReport.DialogSupported Then
            MyReport.ShowDialog()
            ' The caption is re-read from the report after its dialog closes.
            SetCaption()
        End If
    End Sub

    Private Sub FilePrintPreview(sender As Object, e As ItemClickEventArgs)
        ' Print settings are applied first, so the preview uses the current page options and print
        ' range. The command comes from the control's command factory and runs with a default UI
        ' state.
        SetPrintSettings()
        Dim cmd As SpreadsheetCommand = DirectCast(MyDocument.GetService(GetType(ISpreadsheetCommandFactoryService)), ISpreadsheetCommandFactoryService).CreateCommand(SpreadsheetCommandId.FilePrintPreview)
        cmd.ForceExecute(cmd.CreateDefaultCommandUIState())
    End Sub

    Private Sub FilePrint(sender As Object, e As ItemClickEventArgs)
        ' Same order as the preview: settings first, then the print command from the command
        ' factory.
        SetPrintSettings()
        Dim cmd As SpreadsheetCommand = DirectCast(MyDocument.GetService(GetType(ISpreadsheetCommandFactoryService)), ISpreadsheetCommandFactoryService).CreateCommand(SpreadsheetCommandId.FilePrint)
        cmd.ForceExecute(cmd.CreateDefaultCommandUIState())
    End Sub

#End Region

End Class
