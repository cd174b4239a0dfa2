' Builds an in-memory list of report rows (text rows, table column headers, table data rows,
' spanned rows and raw cell rows), then shows a window of them in a flow document or hands the
' whole list to a spreadsheet view, print preview, printer, Excel file or PDF. Each Add method
' appends to RepRows, and the table-based ones look up column definitions in TablesDefs by the
' upper-cased table name, so AddTableDefinition must run before header or data rows for that table
' are added. Show starts the first FillVisiblePart, which on its first pass sets the page width,
' moves the fixed header and footer rows out of RepRows into their own documents, and shifts
' page-break indices to match. Later passes redraw only the rows from the start position up to
' MaxRowCount rows further on. Every output path first runs GetRowSizeAndStyle on each row and
' then builds the report through AsReportPrintPreview.
Imports DevExpress.Xpf.Printing
Imports Microsoft.Win32
Imports System.Windows.Documents
Imports System.Windows.Markup
Imports System.Windows.Threading
Imports DevExpress.Mvvm.Native
Imports DevExpress.XtraPrinting.Native
Imports DevExpress.XtraReports.UserDesigner
Imports System.ServiceModel
Imports Independentsoft.Office.Odf
Imports System.Windows.Media.Effects
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Docking

Partial Public Class AsReportViewer
    Inherits DocumentPanel

    ''' <summary>
    ''' Appends one row that holds a single cell with the given text and returns that cell. The row
    ''' is created as a Cells row and then switched to Text. It has an empty BlockName, so
    ''' CalculatePageWidth measures it on its own.
    ''' </summary>
    Public Function AddString(Text As String, Optional RowType As AsRepRowStyle = AsRepRowStyle.StringRow, Optional RowInfo As Object = Nothing, Optional Width As Decimal = 0) As AsRepRowCell
        Dim CRow As New AsRepRow(AsRepRowType.Cells, RowType, True)
        CRow.BlockName = ""
        CRow.RowStyle = RowType
        Dim RowCell As New AsRepRowCell
        With RowCell
            .sValue = Text
            .CellType = RowType
            ' A width of 0 means the default: AddString("Total") gives WidthD 800, while
            ' AddString("Total", , , 120) gives 120.
            If Width = 0 Then .WidthD = 800 Else .WidthD = Width
        End With
        CRow.RowText = Text
        CRow.RowType = AsRepRowType.Text
        ' HiddenData carries the caller's RowInfo, and ActiveRowInfo returns it when this row is
        ' active.
        CRow.HiddenData = RowInfo
        CRow.IsTableCaption = False
        CRow.RowCells = New List(Of AsRepRowCell)
        CRow.RowCells.Add(RowCell)
        RepRows.Add(CRow)
        Return RowCell
    End Function

    ''' <summary>
    ''' Registers a table's columns under its upper-cased name, so the later header, row and span
    ''' calls find it whatever case they use. Column widths and styles from this list drive both
    ''' page width and cell styling.
    ''' </summary>
    Public Sub AddTableDefinition(TableName As String, ColumnsDefinitions As List(Of AsRepColumn))
        Dim ReportTableDefinition As New AsRepTableDef
        ReportTableDefinition.TableName = TableName
        ReportTableDefinition.ColumnDefinitions = ColumnsDefinitions
        TablesDefs.Add(TableName.ToUpper, ReportTableDefinition)
    End Sub

    ''' <summary>
    ''' Adds a header row with one light-gray, fully bordered cell per caption. No row is added when
    ''' the table or its column list is missing. Each cell takes the ValuesStyle of the column at
    ''' the same position.
    ''' </summary>
    Public Sub AddTableColumnsHeader(TableName As String, Optional Values As List(Of String) = Nothing, Optional RowInfo As Object = Nothing)
        Dim CRow As New AsRepRow(AsRepRowType.Cells, AsRepRowStyle.TableColumnsHeader, True)
        Dim RowCell As AsRepRowCell
        Dim TabDef As AsRepTableDef = TablesDefs(TableName.ToUpper)
        CRow.RowCells = New List(Of AsRepRowCell)
        If Not IsNothing(TabDef) Then
            CRow.HiddenData = RowInfo
            Dim ColsDefs As List(Of AsRepColumn) = TabDef.ColumnDefinitions
            If Not IsNothing(ColsDefs) Then
                CRow.BlockName = TableName.ToUpper
                Dim Caption As String
                Dim l As Integer
                ' The cell count comes from Values when it is supplied, otherwise from the
                ' columns. For example, with 5 columns and no Values you get 5 cells captioned
                ' from the definitions; with Values of 3 strings you get 3 cells using those
                ' strings.
                If Not IsNothing(Values) Then l = Values.Count Else l = ColsDefs.Count
                For i = 0 To l - 1
                    If Not IsNothing(Values) AndAlso Values.Count > i Then
                        Caption = Values(i)
                    Else
                        Caption = ColsDefs(i).Caption
                    End If
                    RowCell = New AsRepRowCell
                    RowCell.sValue = Caption
                    RowCell.ValueStyle = ColsDefs(i).ValuesStyle
                    RowCell.Borders = New ObservableCollectionCore(Of BorderType)
                    With RowCell
                        .Borders.Add(BorderType.AllBorders)
                        .BackGround = Colors.LightGray
                    End With
                    CRow.RowCells.Add(RowCell)
                Next
                ' Marks the row as a table caption, which sets it apart from the data rows added
                ' by AddTableRow.
                CRow.IsTableCaption = True
                RepRows.Add(CRow)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds one data row with one cell per value. Each cell copies ValuesStyle and XlsxFormatString
    ''' from the column at the same index. The BlockName set here ties the row to its table, so
    ''' CalculatePageWidth uses the table's column widths instead of measuring the row.
    ''' </summary>
    Public Sub AddTableRow(TableName As String, Values As List(Of Object), Optional RowInfo As Object = Nothing)
        Dim CRow As New AsRepRow(AsRepRowType.Cells, AsRepRowStyle.TableRow, True)
        Dim RowCell As AsRepRowCell
        Dim TabDef As New AsRepTableDef
        TabDef = TablesDefs(TableName.ToUpper)
        CRow.RowCells = New List(Of AsRepRowCell)
        If Not IsNothing(TabDef) Then
            CRow.HiddenData = RowInfo
            If Not IsNothing(TabDef.ColumnDefinitions) Then
                CRow.BlockName = TableName.ToUpper
                Dim Value As Object
                ' The loop runs over the supplied values, not over the columns, so the number of
                ' cells follows the caller's list.
                For i = 0 To Values.Count - 1
                    If Not IsNothing(Values) AndAlso Values.Count > i Then
                        Value = Values(i)
                    Else
                        Value = ""
                    End If
                    RowCell = New AsRepRowCell
                    RowCell.sValue = Value
                    RowCell.ValueStyle = TabDef.ColumnDefinitions(i).ValuesStyle
                    ' The format string is kept on the cell for the Excel export path.
                    RowCell.XlsxFormatString = TabDef.ColumnDefinitions(i).XlsxFormatString
                    CRow.RowCells.Add(RowCell)
                Next
                CRow.IsTableCaption = False
                RepRows.Add(CRow)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Stores the caller's list itself as the row's cells, so later changes to that list show up in
    ''' the row. A Nothing list adds no row. The empty BlockName makes the row's width count on its
    ''' own in CalculatePageWidth.
    ''' </summary>
    Public Sub AddCells(Values As List(Of AsRepRowCell), Optional Type As AsRepRowStyle = AsRepRowStyle.TableRow, Optional RowInfo As Object = Nothing)
        If Not IsNothing(Values) Then
            Dim CRow As New AsRepRow(AsRepRowType.Cells, Type, True)
            CRow.BlockName = ""
            CRow.RowCells = Values
            CRow.IsTableCaption = False
            CRow.HiddenData = RowInfo
            RepRows.Add(CRow)
        End If
    End Sub

    ''' <summary>
    ''' Adds a row of cells with column spans under a table's name. When the spans do not cover the
    ''' table's columns, it pads with empty single-span cells. A Nothing or empty list adds no row.
    ''' </summary>
    Public Sub AddTableSpanRow(TableName As String, Values As List(Of AsRepRowCell), Optional Type As AsRepRowStyle = AsRepRowStyle.SubCaptionRow, Optional RowInfo As Object = Nothing)
        Dim CRow As New AsRepRow(AsRepRowType.Cells, AsRepRowStyle.TableColumnsHeader, True)
        If Not IsNothing(Values) AndAlso Values.Count <> 0 Then
            CRow.BlockName = TableName.ToUpper
            ' The constructor's TableColumnsHeader style is replaced by the requested Type, which
            ' defaults to SubCaptionRow.
            CRow.RowStyle = Type
            CRow.RowCells = Values
            Dim iSpan As Integer = 0
            ' Adds up how many columns the supplied cells cover.
            For c As Integer = 0 To Values.Count - 1
                iSpan = iSpan + Values(c).ColumnSpan
            Next
            If TablesDefs.ContainsKey(TableName.ToUpper) Then
                Dim TabDef As AsRepTableDef = TablesDefs(TableName.ToUpper)
                ' Example: a 6-column table with cells spanning 2 and 1 gives iSpan 3, so c runs 4
                ' to 6 and adds three blank cells. The padding goes into the caller's Values list,
                ' which is also the row's cell list. With no matching table there is no padding.
                If iSpan < TabDef.ColumnDefinitions.Count Then
                    For c As Integer = iSpan + 1 To TabDef.ColumnDefinitions.Count
                        Dim RowCell As New AsRepRowCell
                        RowCell.sValue = ""
                        RowCell.ColumnSpan = 1
                        Values.Add(RowCell)
                    Next
                End If
            End If
            CRow.HiddenData = RowInfo
            CRow.IsTableCaption = False
            RepRows.Add(CRow)
        End If
    End Sub

    ''' <summary>
    ''' Returns 0 rather than failing when RepRows has not been created. After the first fill the
    ''' count leaves out the fixed header and footer rows that were moved out.
    ''' </summary>
    Public Function RowsCount() As Integer
        If Not IsNothing(RepRows) Then
            Return RepRows.Count
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Call this right after adding a block's last row, because the key is the index of the row
    ''' added most recently. FillVisiblePart later shifts these keys down by the number of fixed
    ''' header rows.
    ''' </summary>
    Public Sub AddPageBreak(BlockTitle As String)
        'RepRows.Count - 1 is the last row of this block
        PageBreaks.Add(RepRows.Count - 1, BlockTitle)
    End Sub

    ''' <summary>
    ''' Returns the RowInfo stored with the active row, or Nothing when the active index is -1 or
    ''' past the end. After the first fill the index counts from the first row below the fixed
    ''' header.
    ''' </summary>
    Public Function ActiveRowInfo() As Object
        If ActiveRow.ActiveRow > -1 AndAlso ActiveRow.ActiveRow < RepRows.Count Then
            Return RepRows(ActiveRow.ActiveRow).HiddenData
        Else
            Return Nothing
        End If
    End Function

    Public Property Chart() As AsChart
        Get
            Return _Chart
        End Get
        Set(ByVal Value As AsChart)
            _Chart = Value
        End Set
    End Property

    Public Property IsSPreadSheetMode() As Boolean
        Get
            Return _IsSPreadSheetMode
        End Get
        Set(ByVal Value As Boolean)
            _IsSPreadSheetMode = Value
        End Set
    End Property

    ''' <summary>
    ''' In normal mode this fills the body from row 0, docks the panel in the host's document group
    ''' and activates it. In spreadsheet mode it fills an AsSpreadSheet instead. When an exception
    ''' is passed in, nothing is docked and the exception goes to the host's error handler.
    ''' </summary>
    Overloads Sub Show(Optional ex As Exception = Nothing, Optional IsSpreadSheet As Boolean = False)
        ' The flow-document fill is skipped once spreadsheet mode is set, because the spreadsheet
        ' then shows the rows.
        If RepRows.Count > 0 AndAlso Not IsSPreadSheetMode Then
            FillVisiblePart(0)
            ActiveRow.ActiveRow = 0
        End If
        If Not IsNothing(Chart) Then
            ChartPanel.Content = Chart
            ChartPanel.Visibility = Visibility.Visible
        Else
            ChartPanel.Visibility = Visibility.Collapsed
        End If

        If ex Is Nothing Then
            If Not IsSpreadSheet AndAlso Not IsSPreadSheetMode Then
                Settings.HostingEnvironment().AddPanelToDocumentGroup(Me, ShowInner)
                SetBarStates()
                Settings.HostingEnvironment().LayoutManager.Activate(Me)
            Else
                Dim CreatedSS As Boolean = False
                ' An existing spreadsheet is reused and refilled. Only a newly created one is
                ' shown, so calling Show again does not open a second window.
                If IsNothing(MySS) Then
                    CreatedSS = True
                    MySS = New AsSpreadSheet
                End If
                MySS.FillReport(Me, 0, True)
                ' Setting this flag makes later calls to Show take the spreadsheet path even when
                ' IsSpreadSheet is False.
                IsSPreadSheetMode = True
                If CreatedSS Then MySS.Show(True)
            End If
        End If
        ' BeginInvoke puts the error handler in the host dispatcher's queue, so it runs after this
        ' method returns and not inside it.
        If ex IsNot Nothing Then Settings.HostingEnvironment.Dispatcher.BeginInvoke(New ErrorHandlerDelegate(AddressOf Settings.HostingEnvironment.ErrorHandler), ex)
    End Sub

    ''' <summary>
    ''' Builds the preview report after sizing and styling every row. ExportName falls back to
    ''' ReportName only when both Name and ExportName are empty.
    ''' </summary>
    Function PreviewReport() As ReportGrid
        Dim RepPrint As New AsReportPrintPreview(Me)
        For i = 0 To RepRows.Count - 1
            GetRowSizeAndStyle(RepRows(i))
        Next
        If Name = "" AndAlso ExportName = "" Then ExportName = ReportName
        ' The third argument is the document-map flag, as ExportToPdf shows by passing
        ' showDocumentMap in that place.
        Return RepPrint.CreateReport(True, True, True)
    End Function

    ''' <summary>
    ''' Prints the same report the preview builds, apart from the first CreateReport flag. Any
    ''' failure shows a localized message box instead of going to the host error handler.
    ''' </summary>
    Sub PrintReport()
        Try
            Dim RepPrint As New AsReportPrintPreview(Me)
            For i = 0 To RepRows.Count - 1
                GetRowSizeAndStyle(RepRows(i))
            Next
            If Name = "" AndAlso ExportName = "" Then ExportName = ReportName
            PrintHelper.Print(RepPrint.CreateReport(False, True, True))
        Catch ex As Exception
            MessageBox.Show(Core.Resources.ErrorWord & " - " & ex.Message, Core.Resources.Print, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Lets the user pick a file and writes the report as XLS or XLSX, then tries to open it. If
    ''' the dialog is cancelled nothing is built. The sFilename argument is replaced by the chosen
    ''' path before anything is written.
    ''' </summary>
    Sub ExportToExcel(sExportFormat As String, Optional sFilename As String = "c:\tmp\export", Optional SheetName As String = "Sheet1")
        Dim sf As New SaveFileDialog
        Dim Response As Boolean

        sf.DefaultExt = sExportFormat
        sf.Filter = "Excel Workbooks|*.xls;*.xlsx"
        sf.AddExtension = True
        ' The suggested name is ExportName, or the report's name when ExportName is empty.
        If ExportName = "" Then sf.FileName = MyReport.Name Else sf.FileName = ExportName
        sf.OverwritePrompt = True
        sf.Title = "Save file"
        sf.ValidateNames = True
        Response = sf.ShowDialog()
        If Response = True Then

            sFilename = sf.FileName
            Dim RepPrint As New AsReportPrintPreview(Me)
            For i = 0 To RepRows.Count - 1
                GetRowSizeAndStyle(RepRows(i))
            Next
            Dim Rep = RepPrint.CreateReport(False, False, True)
            Try
                ' Only "XLS", in any letter case, gives the legacy format; any other value writes
                ' XLSX. Both formats write a single sheet with the given name and no grid lines,
                ' and export cell values rather than their display text.
                If sExportFormat.ToUpper = "XLS" Then
                    Dim xlsOptions = New DevExpress.XtraPrinting.XlsExportOptions()
                    xlsOptions.ShowGridLines = False
                    xlsOptions.ExportMode = DevExpress.XtraPrinting.XlsExportMode.SingleFile
                    xlsOptions.SheetName = SheetName
                    xlsOptions.TextExportMode = DevExpress.XtraPrinting.TextExportMode.Value
                    Rep.ExportToXls(sFilename, xlsOptions)
                Else
                    Dim xlsxOptions = New DevExpress.XtraPrinting.XlsxExportOptions()
                    xlsxOptions.ShowGridLines = False
                    xlsxOptions.ExportMode = DevExpress.XtraPrinting.XlsxExportMode.SingleFile
                    xlsxOptions.SheetName = SheetName
                    xlsxOptions.TextExportMode = DevExpress.XtraPrinting.TextExportMode.Value
                    Rep.ExportToXlsx(sFilename, xlsxOptions)
                End If

                ' If the file cannot be opened with its associated program, the user only sees the
                ' export-succeeded message with the path, because the file has already been
                ' written.
                Try
                    Process.Start(sFilename)
                Catch ex As Exception
                    MessageBox.Show(Core.Resources.ExportOk & " " & sFilename, Core.Resources.FileExport)
                End Try
            Catch ex As IO.IOException
                ' A locked-file message, with a wildcard for the path, is turned into a localized
                ' ASException that names the file. Any other IO error goes to the handler
                ' unchanged.
                If ex.Message Like "The process cannot access the file * because it is being used by another process." Then
                    Dim NEx As New ASException(String.Format(Core.Resources.ApplicationCannotAccessTheFile, sFilename))
                    Settings.HostingEnvironment().ErrorHandler(NEx)
                Else
                    Settings.HostingEnvironment().ErrorHandler(ex)
                End If
            Catch ex As Exception
                Settings.HostingEnvironment().ErrorHandler(ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Writes the PDF straight to the given path without a dialog. It catches nothing here, so
    ''' export errors go up to the caller.
    ''' </summary>
    Sub ExportToPdf(Optional sFilename As String = "c:\tmp\export.pdf", Optional showDocumentMap As Boolean = True)
        Dim RepPrint As New AsReportPrintPreview(Me)
        For i = 0 To RepRows.Count - 1
            GetRowSizeAndStyle(RepRows(i))
        Next
        Dim Rep = RepPrint.CreateReport(False, True, showDocumentMap)
        Rep.ExportToPdf(sFilename)
    End Sub

    ''' <summary>
    ''' Sets one page width for the header, body and footer documents so their columns line up. The
    ''' width is the widest of every defined table's column-width sum and every row not tied to a
    ''' defined table, plus the bullet column and the font size.
    ''' </summary>
    Private Sub CalculatePageWidth()
        Dim MaxWidth As Double = 0
        Dim RowWidth As Double = 0
        For Each TabDef In TablesDefs.Keys
            Dim TabWidth As Double = 0
            Dim ColDefs As List(Of AsRepColumn) = TablesDefs(TabDef).ColumnDefinitions
            For c = 0 To ColDefs.Count - 1
                ' Columns without an explicit width use the default for their value style. For
                ' example, widths 100 and 150 plus one column with width 0 give 250 plus that
                ' style's default.
                If ColDefs(c).WidthD > 0 Then
                    TabWidth = TabWidth + ColDefs(c).WidthD
                Else
                    TabWidth = TabWidth + DefaultColWidth(ColDefs(c).ValuesStyle)
                End If
            Next
            ColDefs = Nothing
            If MaxWidth < TabWidth Then
                MaxWidth = TabWidth
            End If
        Next
        For r = 0 To RepRows.Count - 1
            ' Rows whose BlockName is a registered table are skipped, because their table was
            ' already measured above. AddString and AddCells rows, and span rows for unknown
            ' tables, are measured cell by cell.
            If RepRows(r).BlockName = "" OrElse TablesDefs.ContainsKey(RepRows(r).BlockName) = False Then
                RowWidth = GetRowWidth(RepRows(r))
                If MaxWidth < RowWidth Then MaxWidth = RowWidth
            End If
        Next
        MaxWidth = MaxWidth + GetBulletColWidth()
        ' The font size is set before it is added to MaxWidth, so the width includes exactly 0.2.
        myHeader.FontSize = 0.2
        myFlowDocument.FontSize = 0.2
        myFooter.FontSize = 0.2

        myHeader.Foreground = Settings.GetForegroundBrush()

        MaxWidth = MaxWidth + myFlowDocument.FontSize
        myFlowDocument.PageWidth = MaxWidth
        myFlowDocument.Foreground = Settings.GetForegroundBrush()
        myFooter.PageWidth = MaxWidth
        myHeader.PageWidth = MaxWidth
        myFooter.Foreground = Settings.GetForegroundBrush()

    End Sub

    ''' <summary>
    ''' Adds up the row's cell widths, using the value style's default width for any cell whose
    ''' WidthD is 0. A default AddString row comes out at 800.
    ''' </summary>
    Private Function GetRowWidth(repRow As AsRepRow) As Double
        Dim CRowCells As List(Of AsRepRowCell) = repRow.RowCells
        Dim RowWidth As Double = 0
        For c = 0 To CRowCells.Count - 1
            If CRowCells(c).WidthD = 0 Then
                RowWidth = RowWidth + DefaultColWidth(CRowCells(c).ValueStyle)
            Else
                RowWidth = RowWidth + CRowCells(c).WidthD
            End If
        Next
        Return RowWidth
    End Function

    ''' <summary>
    ''' When docked, the selected-row count and the 1-based current row are shown in the host's
    ''' status bar. When floating, they go to this panel's own status bar, which is then made
    ''' visible.
    ''' </summary>
    Private Sub AsReportViewer_GotFocus(sender As Object, e As RoutedEventArgs) Handles Me.GotFocus
        If Not IsFloating Then
            Settings.HostingEnvironment.StatusBarSelectedRows(String.Format(Core.Resources.StatusSelectedRows, SelectedRows.Count))
            Settings.HostingEnvironment.StatusBarCurrentRow(String.Format(Core.Resources.StatusRows, ActiveRow.ActiveRow + 1, RepRows.Count))
        Else
            StatusBarSelectedRows.Content = String.Format(Core.Resources.StatusSelectedRows, SelectedRows.Count)
            StatusBarCurrentRow.Content = String.Format(Core.Resources.StatusRows, ActiveRow.ActiveRow + 1, RepRows.Count)
        End If
        If IsFloating Then RibbonStatusBar.Visibility = Visibility.Visible

        FocusManager.SetFocusedElement(Me, myFlowDocument)
    End Sub

    ''' <summary>
    ''' InitReport runs first, then the brushes are chosen. The body background depends on the theme
    ''' name: listed themes get GhostWhite or White, and all others use the settings background,
    ''' which the header and footer use in every theme.
    ''' </summary>
    Private Sub AsReport_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        InitReport()
        SelectedRowBrush = GetSelectedRowBrush()


        Select Case ApplicationThemeHelper.ApplicationThemeName
            Case "Office2007Blue", "DeepBlue", "LightGray", "Seven", "Office2007Black", "Office2007Silver", "VS2010", "Office2010Black", "Office2013LightGray", "Office2013DarkGray"
                ThemeBackGroundBrush = Brushes.GhostWhite
            Case "Office2010Silver", "Office2010Blue", "DXStyle"
                ThemeBackGroundBrush = Brushes.White
            Case Else
                ThemeBackGroundBrush = Settings.GetBackgroundBrush()
        End Select

        myHeader.Background = Settings.GetBackgroundBrush()
        myFooter.Background = Settings.GetBackgroundBrush()
        myFlowDocument.Background = ThemeBackGroundBrush
    End Sub

    Private Sub AsReportViewer_IsStylusCaptureWithinChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.IsStylusCaptureWithinChanged
    End Sub

    ''' <summary>
    ''' Sets the scroll bar range to the row count as it stands at load time, and copies the host
    ''' control's font family to all three documents so they match.
    ''' </summary>
    Private Sub AsReport_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        scb.Minimum = 0
        scb.Maximum = RepRows.Count - 1
        scb.Value = 0
        myFlowDocument.FontFamily = New FontFamily(CType(Settings.HostingEnvironment, Control).FontFamily.Source)
        scrl = FindScrollViewer(scV)
        myHeader.FontFamily = myFlowDocument.FontFamily
        myFooter.FontFamily = myFlowDocument.FontFamily
        FocusManager.SetFocusedElement(Me, myFlowDocument)
        StatusBarDBName.Content = Settings.HostingEnvironment.StatusBarDBName
        StatusBarLogin.Content = Settings.HostingEnvironment.StatusBarLogin
    End Sub

    ''' <summary>
    ''' Turns a start and end, where -1 means not given, into a valid row range. With both unset, it
    ''' starts at the scroll bar value. With only a start, end is start plus MaxRowCount. With only
    ''' an end, start is end minus MaxRowCount.
    ''' </summary>
    Private Sub FindFillableArea(ByRef StartPos As Integer, ByRef EndPos As Integer)
        If StartPos = -1 AndAlso EndPos = -1 Then
            StartPos = CInt(scb.Value)
            EndPos = StartPos + MaxRowCount
        ElseIf StartPos > -1 AndAlso EndPos = -1 Then
            EndPos = StartPos + MaxRowCount
        ElseIf StartPos = -1 AndAlso EndPos > -1 Then
            If EndPos >= RepRows.Count Then EndPos = RepRows.Count - 1
            StartPos = EndPos - MaxRowCount
        End If

        ' Both positions are then clamped to 0 through Count-1. Example: 50 rows, MaxRowCount 30,
        ' start 40 gives end 70, clamped to 49. An end of 10 alone gives start -20, clamped to 0.
        If StartPos < 0 Then StartPos = 0
        If EndPos < 0 Then EndPos = 0
        If StartPos > RepRows.Count - 1 Then StartPos = RepRows.Count - 1
        If EndPos > RepRows.Count - 1 Then EndPos = RepRows.Count - 1
    End Sub

    ''' <summary>
    ''' Redraws the body with rows from the start position. The first call also does one-time setup:
    ''' page width, moving the fixed header and footer rows out, and remapping page breaks.
    ''' FirstFillDone keeps that setup from running twice.
    ''' </summary>
    Private Sub FillVisiblePart(Optional ByVal FirstRowNum As Integer = -1, Optional ByVal ForceRefresh As Boolean = False)
        Dim StartPos As Integer = -1
        Dim EndPos As Integer = -1
        Dim i As Integer
        Dim f As Double
        If RepRows.Count = 0 Then
            myFlowDocument.Blocks.Clear()
            Return
        End If

        ' An explicit first row wins; otherwise the start comes from FindFirstVisibleRow.
        If FirstRowNum > -1 Then StartPos = FirstRowNum Else FindFirstVisibleRow(Nothing, StartPos, Nothing)

        ' Width is measured before the fixed rows are removed, so header and footer rows still
        ' count toward the page width.
        If FirstFillDone = False Then CalculatePageWidth()
        bSkipCalculation = True
        ' The first N rows are drawn into the header document, then taken off the front of RepRows
        ' one at a time into HeaderRows. This keeps their order, and from then on body indices
        ' start after them.
        If FirstFillDone = False AndAlso UnmovableHeaderLinesCount > 0 Then
            myHeader.Blocks.Clear()
            For i = 0 To UnmovableHeaderLinesCount - 1
                AddRepRow(RepRows(i), i, True, myHeader)
            Next
            HeaderRows = New List(Of AsRepRow)
            For i = 0 To UnmovableHeaderLinesCount - 1
                HeaderRows.Add(RepRows(0))
                RepRows.RemoveAt(0)
            Next
            scVHeader.Document.PageHeight = scV.ActualHeight
            scVHeader.BorderThickness = New Thickness(0, 0, 0, 2)
            bSkipCalculation = True
        ElseIf UnmovableHeaderLinesCount = 0 Then
            scVHeader.Height = 0
        End If

        ' The last N rows are drawn into the footer document and saved in FooterRows before they
        ' are cut from the end of RepRows.
        If FirstFillDone = False AndAlso UnmovableFooterLinesCount > 0 Then
            myFooter.Blocks.Clear()
            FooterRows = New List(Of AsRepRow)
            For i = RepRows.Count - UnmovableFooterLinesCount To RepRows.Count - 1
                AddRepRow(RepRows(i), i, True, myFooter)
                FooterRows.Add(RepRows(i))
            Next
            With scVFooter
                .BorderThickness = New Thickness(0, 2, 0, 0)
                bSkipCalculation = True
                .UpdateLayout()

            End With
            For i = 0 To UnmovableFooterLinesCount - 1
                RepRows.RemoveAt(RepRows.Count - 1)
            Next
            scVFooter.Document.PageHeight = scV.ActualHeight
        ElseIf UnmovableFooterLinesCount = 0 Then
            scVFooter.Height = 0
        End If

        ' If only fixed rows existed, the body is left empty.
        If RepRows.Count = 0 Then
            myFlowDocument.Blocks.Clear()
            Return
        End If

        ' Page-break keys were recorded against the original indices, so keys at or past the
        ' header count move down by it. Example: 2 header rows and a break after row 10 give key
        ' 8. Lower keys stay as they are.
        If FirstFillDone = False Then
            If PageBreaks IsNot Nothing AndAlso PageBreaks.Count > 0 Then
                Dim PageBreaks2 As New Dictionary(Of Integer, String)
                For i = 0 To PageBreaks.Count - 1
                    If UnmovableHeaderLinesCount > 0 AndAlso PageBreaks.Keys(i) >= UnmovableHeaderLinesCount Then
                        PageBreaks2.Add(PageBreaks.Keys(i) - UnmovableHeaderLinesCount, PageBreaks.Values(i))
                    Else
                        PageBreaks2.Add(PageBreaks.Keys(i), PageBreaks.Values(i))
                    End If
                Next
                PageBreaks.Clear()
                PageBreaks = PageBreaks2
                PageBreaks2 = Nothing
            End If
            ActiveRow.ActiveRow = 0
            myFlowDocument.PageHeight = scV.ActualHeight
        End If
        FirstFillDone = True

        FindFillableArea(StartPos, EndPos)
        If StartPos > RepRows.Count - 1 Then StartPos = RepRows.Count - 1
        If EndPos > RepRows.Count - 1 Then EndPos = RepRows.Count - 1

        ' The redraw is skipped when the start row has not changed, the view is shorter than
        ' FilledWidth, and no refresh is forced. Otherwise the body is rebuilt and the filled
        ' range is recorded for ShiftUp.
        If StartPos = FilledStartValue AndAlso scV.ActualHeight < FilledWidth AndAlso Not ForceRefresh Then
            bSkipCalculation = True
            Return
        Else
            myFlowDocument.Blocks.Clear()
            For i = StartPos To EndPos
                AddRepRow(RepRows(i), i, True, Nothing)
            Next
            FilledStartValue = StartPos
            FilledEndValue = EndPos
        End If


        NavigateToRow(StartPos)
        ' Shrinks the scroll bar's viewport by ViewportSize/(Count+ViewportSize). For example, a
        ' viewport of 10 with 90 rows gives f = 0.1 and a viewport of 9.9.
        f = scb.ViewportSize / (RepRows.Count + scb.ViewportSize)
        scb.ViewportSize = scb.ViewportSize - f
    End Sub

    ''' <summary>
    ''' Scrolls down by one row. It adds the row just after the filled range to the body when one
    ''' exists, then moves to one past the last visible row, clamped to the last index, and syncs
    ''' the scroll bar to it.
    ''' </summary>
    Private Sub ShiftUp()
        Dim Rect As Rect
        Dim LastVisibleRow As Integer
        Dim sv As New ScrollViewer
        FindLastVisibleRow(Rect, LastVisibleRow, sv)

        If FilledEndValue < RepRows.Count - 1 Then AddRepRow(RepRows(FilledEndValue + 1), FilledEndValue + 1, True, Nothing)
        ' Lays out the body so the row just added has a position before NavigateToRow uses it.
        scV.UpdateLayout()
        LastVisibleRow = LastVisibleRow + 1
        If LastVisibleRow >= RepRows.Count Then LastVisibleRow = RepRows.Count - 1
        NavigateToRow(LastVisibleRow)
        Dim FirstVisibleRow As Integer
        FirstVisibleRow = FirstVisibleRow + 1
        If FirstVisibleRow >= RepRows.Count Then FirstVisibleRow = RepRows.Count - 1
        scb.Value = LastVisibleRow

    End Sub

End Class
