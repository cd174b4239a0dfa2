' Builds a printable DevExpress report from the tree list inside a TreeViewPanel and can show it
' in a preview window. CreateGroupedReport does all the work in order. It builds a title and
' filter table for the report header and a column-header table. It adds one table row per visible
' node, or per checked node when the panel has a selection, indented by tree level. It then adds
' summary rows for the grid's total summaries and a page footer. Column layout is first collected
' into a list of AsTableReportColumn, and every later table reads widths, alignment and formats
' from that list. The finished report is kept in xrep and returned.
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraReports.UI.Rtf
Imports DevExpress
Imports DevExpress.XtraEditors
Imports DevExpress.Utils
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraPrinting.Preview
Imports DevExpress.Xpf.Grid
Imports QuataVik.Core
Imports DevExpress.Xpf.Editors.Settings
Imports System.Drawing.Printing

Public Class AsTableReportTree
    ''' <summary>
    ''' Holds the report built by the most recent CreateGroupedReport call; each call replaces it
    ''' with a new ReportGrid.
    ''' </summary>
    Private xrep As ReportGrid = Nothing
    ''' <summary>
    ''' Used as the PrintInfo key, the report Name and the preview's export name; stays "" unless a
    ''' non-blank name is given.
    ''' </summary>
    Public Property ExportName As String = ""

    ''' <summary>
    ''' A name that is Nothing, empty or only whitespace is ignored, so ExportName keeps its ""
    ''' default.
    ''' </summary>
    Public Sub New(Optional ByVal reportName As String = "")
        If Not String.IsNullOrWhiteSpace(reportName) Then
            ExportName = reportName
        End If
    End Sub

    ''' <summary>
    ''' Returns the generated ReportGrid after CreateDocument has run; when showReport is True it
    ''' also opens a PrintPreviewFormEx bound to the report's printing system. isPreview selects
    ''' larger screen fonts and allows fit-to-page scaling; when it is False, lines are always drawn
    ''' and smaller fonts are used.
    ''' </summary>
    Public Function CreateGroupedReport(ByVal tvPanel As TreeViewPanel, ByVal showReport As Boolean,
                                        Optional ByVal isPreview As Boolean = True) As ReportGrid

        Dim grd As TreeListControl = tvPanel.Tree
        Dim view As TreeListView = tvPanel.Tree.View
        ' Field names already turned into report columns, so a field that appears twice among the
        ' visible columns is printed only once.
        Dim visColumnsNames As New ObjectModel.ObservableCollection(Of String)
        Dim RepColumns As New List(Of AsTableReportColumn)
        ' Page settings (margins, orientation, header mode, lines, fit-to-page, footer options)
        ' are read from the PrintInfo stored under ExportName.
        Dim pi As PrintInfo = New PrintInfo(ExportName)
        Dim rep As XRTable
        Dim xrRow As XRTableRow
        Dim xrCell As XRTableCell
        Dim xrl As PrintPreviewFormEx = New PrintPreviewFormEx
        ' Preview window caption is the company name followed by the panel caption.
        xrl.Text = Settings.HostingEnvironment.BOS.CoreParams.CompanyName & " " & tvPanel.Caption.ToString
        Dim fnt As Font
        Dim fntStyle As System.Drawing.FontStyle = System.Drawing.FontStyle.Regular
        Dim fnts As String = Settings.HostingEnvironment.FontFamily.Source
        ' Base font size: 11 for preview, 9 otherwise. Later sizes are multiples of it, e.g.
        ' preview data cells use 11 * 0.65 = 7.15 and preview headers use 11 * 0.7 = 7.7.
        Dim fntSizeSmall As Integer = If(isPreview, 11, 9)
        Dim coefForHead As Double = 0.65

        Dim reportWidth As Single = 0.0
        Dim xWidth As Single
        Dim fitToPage As Boolean
        ' When the panel reports any selected rows, only checked nodes are printed and only Custom
        ' totals are shown.
        Dim usingSelectedRows As Boolean = tvPanel.GetSelectedRowsCount() > 0

        ' Grid lines are drawn when the print settings ask for them, and always for non-preview
        ' output; otherwise borders are painted white.
        Dim lines As Boolean = (pi.ShowLines) Or (Not isPreview)
        ' ReportTitle may hold several lines separated by CRLF; each becomes its own header row.
        ' An empty first line is replaced by the panel caption.
        Dim rtit() As String = Split(tvPanel.ReportTitle, vbCrLf)
        If rtit(0) = "" Then
            rtit(0) = tvPanel.Caption.ToString
        End If

        'header 
        xrep = New ReportGrid
        xrep.isPreview = isPreview
        xrep.PaperKind = System.Drawing.Printing.PaperKind.A4
        xrep.Name = ExportName
        ' PrintInfo margins are scaled by 100 into report units, e.g. a margin of 0.5 becomes 50.
        xrep.Margins.Left = pi.MarginLeft * 100
        xrep.Margins.Right = pi.MarginRight * 100
        xrep.Landscape = (pi.PaperOrientation = "Landscape")
        ' Printable width left between the margins. For example, A4 portrait at 827 wide with 50
        ' on each side gives 727; this value caps every column and drives the width distribution
        ' below.
        Dim contentWidth As Single = xrep.PageWidth - xrep.Margins.Left - xrep.Margins.Right

        Dim ph As String = pi.PrintHeader
        Dim printReportTitleCondition As Boolean = False
        ' The full multi-line title is printed when PrintHeader is "Always", or "PrintIfOpen"
        ' while the inner details panel is visible; otherwise only the first title line is kept.
        If ph = "Always" OrElse (ph = "PrintIfOpen" AndAlso tvPanel.InnerDetailsPanel.IsVisible) Then
            printReportTitleCondition = True
        End If

        rep = New XRTable
        rep.Padding = New PaddingInfo(3, 3, 1, 1)
        rep.BeginInit()
        rep.WidthF = contentWidth
        fntStyle = System.Drawing.FontStyle.Bold
        For i As Integer = 0 To UBound(rtit)
            xrRow = New XRTableRow
            xrRow.WidthF = contentWidth
            xrCell = New XRTableCell
            xrCell.Text = rtit(i)
            If i = 0 Then
                If Not isPreview Then
                    ' The first title line is bold at 1.4 times the base size for non-preview
                    ' output (9 * 1.4 = 12.6) and at the base size 11 in preview; later lines use
                    ' 8 in preview or 9 otherwise.
                    fnt = New Font(fnts, CSng(fntSizeSmall * 1.4), fntStyle)
                Else
                    fnt = New Font(fnts, fntSizeSmall, fntStyle)
                End If
            Else
                fnt = New Font(fnts, If(isPreview, 8, fntSizeSmall), fntStyle)
            End If
            If i = 1 Then
                ' Extra top padding separates the second title line from the first.
                xrCell.Padding = New PaddingInfo(3, 3, 5, 1)
            End If
            xrCell.TextAlignment = TextAlignment.TopLeft
            xrCell.Font = fnt
            xrRow.Cells.Add(xrCell)
            rep.Rows.Add(xrRow)
            ' Without the full-title condition the loop stops after the first line, so the
            ' remaining title lines are dropped.
            If i = 0 AndAlso Not printReportTitleCondition Then Exit For
        Next

        'filter string
        If grd.FilterString <> "" AndAlso pi.PrintFilterCondition AndAlso grd.IsFilterEnabled Then
            ' Reached only for a non-empty, enabled filter when the print settings ask for the
            ' filter condition; it is added as one more bold row of the header table.
            xrRow = New XRTableRow
            xrRow.WidthF = contentWidth
            Dim filtString As String = Space(3) & Resources.FilterCondition & " - " & vbCrLf & grd.FilterString
            ' Every occurrence of True/False becomes the localized Yes/No text, and "#" is removed
            ' from the filter text.
            filtString = Replace(filtString, "True", Resources.Yes)
            filtString = Replace(filtString, "False", Resources.No)
            filtString = Replace(filtString, "#", "")
            For i As Integer = 0 To grd.Columns.Count - 1
                ' Field names in brackets are swapped for header captions, e.g. "[Qty] > 5"
                ' becomes "[Quantity] > 5" for a column whose caption is Quantity.
                filtString = Replace(filtString, "[" & grd.Columns(i).FieldName & "]", "[" & grd.Columns(i).HeaderCaption.ToString & "]")
            Next
            xrCell = New XRTableCell
            xrCell.Text = filtString
            xrCell.Multiline = True
            xrCell.Padding = New PaddingInfo(3, 3, 5, 1)
            xrCell.TextAlignment = TextAlignment.TopLeft
            xrCell.Font = New Font(fnts, 8, System.Drawing.FontStyle.Bold)
            xrCell.WidthF = contentWidth
            xrRow.Cells.Add(xrCell)
            xrRow.Padding = xrCell.Padding
            rep.Rows.Add(xrRow)
        End If
        rep.EndInit()
        ' The title and filter table goes into the report's RepHeader band, apart from the column
        ' headers and data.
        xrep.RepHeader.Controls.AddRange(New XRControl() {rep})

        ' With no visible rows the report holds only the header table; it is generated, optionally
        ' shown and returned without columns or totals.
        If grd.VisibleRowCount = 0 Then
            If ExportName <> "" Then
                xrep.Name = ExportName
            End If
            xrep.CreateDocument()
            If showReport Then
                xrl.PrintingSystem = xrep.PrintingSystem
                xrl.Show()
            End If

            Return xrep
        End If

        Dim indFirst As Integer = 10 'отступ первой колонки 
        ' Deepest node level among visible rows. The first column is widened by maxLevel *
        ' indFirst so indented text still fits, e.g. level 3 adds 30.
        Dim maxLevel As Integer = 0
        For ii As Integer = 0 To grd.VisibleRowCount - 1
            Dim node As TreeListNode = grd.View.GetNodeByVisibleIndex(ii)
            If node.Level > maxLevel Then
                maxLevel = node.Level
            End If
        Next

        ' When the first visible column carries a non-Custom total, an extra leading column with
        ' an empty FieldName and width 120 is inserted. Its data cells stay blank because no value
        ' is read for an empty field.
        If FirstColumnSummaryExist(view) Then
            Dim col As New AsTableReportColumn()
            col.FieldName = ""
            col.Header = ""
            col.VisibleIndex = 0
            col.WidthF = 120
            col.IsSummary = False
            col.IsGroupColumn = False
            RepColumns.Add(col)
        End If

        'columns
        For i As Integer = 0 To view.VisibleColumns.Count - 1
            ' Skips a field already added, keeping the first visible column with that field name.
            If visColumnsNames.Contains(view.VisibleColumns(i).FieldName) Then
                Continue For
            End If

            Dim tcol As New AsTableReportColumn
            With tcol
                .FieldName = view.VisibleColumns(i).FieldName
                .Header = view.VisibleColumns(i).HeaderCaption.ToString
                .VisibleIndex = i
                .IsSummary = False
                .IsGroupColumn = False
                .WidthF = view.VisibleColumns(i).ActualDataWidth
                If i = 0 Then
                    ' Only the first visible column gets the extra room for tree indentation.
                    .WidthF += maxLevel * indFirst
                End If
                ' GridIndex is the column's position in grd.Columns. Later steps read edit
                ' settings, column type and total summaries through it.
                For ii As Integer = 0 To grd.Columns.Count - 1
                    If grd.Columns(ii).FieldName = tcol.FieldName Then
                        .GridIndex = ii
                        Exit For
                    End If
                Next
                visColumnsNames.Add(view.VisibleColumns(i).FieldName)
            End With
            ' Unbound Object columns are left out of the report, although their field name is
            ' still recorded as seen.
            If view.VisibleColumns(i).UnboundType <> DevExpress.Data.UnboundColumnType.Object Then
                RepColumns.Add(tcol)
            End If
        Next

        'grouping
        Dim x As Single = 0.0              'сумма ширин
        ' Columns are packed into groups that fill one content width. When the next column would
        ' overflow, the free space left is spread over the current group: an even integer share to
        ' each column and the remainder to the last one.
        Dim gFirstColumnIndex As Integer = 0
        Dim gLastColumnIndex As Integer = -1
        reportWidth = 0
        For i As Integer = 0 To RepColumns.Count - 1
            Dim col As AsTableReportColumn = RepColumns(i)
            ' A column wider than the page is clamped to contentWidth, so no single column exceeds
            ' the printable width.
            If col.WidthF > contentWidth Then
                col.WidthF = contentWidth
            End If
            ' Example with contentWidth 700 and widths 300, 300, 200: at the third column x = 600,
            ' so 100 remains for two columns. xWidth = 100 Mod 2 = 0 and addWidth = 50, giving
            ' 350, 350, 200 and reportWidth 900. With 101 left, each gets 50 and the last gets 1
            ' more.
            If x < contentWidth And (x + col.WidthF > contentWidth) Then
                xWidth = (contentWidth - x) Mod (gLastColumnIndex - gFirstColumnIndex + 1)
                Dim addWidth As Integer = (contentWidth - x - xWidth) / (gLastColumnIndex - gFirstColumnIndex + 1)
                For j As Integer = gFirstColumnIndex To gLastColumnIndex
                    RepColumns(j).WidthF += addWidth
                    reportWidth += addWidth
                Next
                RepColumns(i - 1).WidthF += xWidth
                reportWidth += xWidth
                x = 0
                gFirstColumnIndex = gLastColumnIndex + 1
            ElseIf x = contentWidth Then
                x = 0
            End If
            gLastColumnIndex += 1
            x += RepColumns(i).WidthF
            reportWidth += RepColumns(i).WidthF
            Dim tc As AsTableReportColumn = RepColumns(i)
            With tc
                ' Alignment and display format come from the grid column's EditSettings when
                ' present. Otherwise the panel's column type decides: Boolean cells are centered
                ' and later turned into Yes/No, and Unknown-typed columns are treated as images
                ' and printed blank.
                Dim editSettings = grd.Columns(.GridIndex).EditSettings
                If Not IsNothing(editSettings) Then
                    .DisplayFormat = editSettings.DisplayFormat
                    Select Case editSettings.HorizontalContentAlignment
                        Case EditSettingsHorizontalAlignment.Left
                            .ContentAlignment = TextAlignment.TopLeft
                        Case EditSettingsHorizontalAlignment.Right
                            .ContentAlignment = TextAlignment.TopRight
                        Case EditSettingsHorizontalAlignment.Center
                            .ContentAlignment = TextAlignment.TopCenter
                        Case EditSettingsHorizontalAlignment.Stretch
                            .ContentAlignment = TextAlignment.TopJustify
                        Case Else
                            .ContentAlignment = TextAlignment.TopLeft
                    End Select
                Else
                    Dim treeCol As MyTreeColumn = grd.Columns(.GridIndex)
                    Dim colType As DataColumnType = tvPanel.GetColumnType(treeCol.Name)
                    If colType = DataColumnType.Boolean Then
                        RepColumns(i).BooleanBased = True
                        .ContentAlignment = TextAlignment.TopCenter
                    ElseIf colType = DataColumnType.Unknown Then
                        RepColumns(i).IsImage = True
                        .ContentAlignment = TextAlignment.MiddleCenter
                    Else
                        .ContentAlignment = TextAlignment.TopLeft
                    End If
                End If
            End With
        Next

        ' Fit-to-page applies only in preview, when enabled in PrintInfo and the columns exceed
        ' the page. Cells then get proportional Weight instead of fixed widths and the table is
        ' set to contentWidth, e.g. a 350 column out of 900 total takes about 272 of 700.
        If reportWidth > contentWidth AndAlso pi.FitToPage AndAlso isPreview Then
            fitToPage = True
        Else
            fitToPage = False
        End If

        'column headers 
        xrRow = New XRTableRow
        ' Column header row: light blue, bold, word-wrapped, aligned like the column's content.
        xrRow.BackColor = Color.LightBlue
        xrRow.Borders = BorderSide.All
        If lines Then
            xrRow.BorderColor = Color.LightSteelBlue
        Else
            xrRow.BorderColor = Color.White
        End If

        For i As Integer = 0 To RepColumns.Count - 1
            xrCell = New XRTableCell
            xrCell.Text = RepColumns(i).Header
            xrCell.WordWrap = True

            If fitToPage Then
                xrCell.Weight = RepColumns(i).WidthF
            Else
                xrCell.WidthF = RepColumns(i).WidthF
            End If

            fntStyle = System.Drawing.FontStyle.Bold

            If Not isPreview Then
                fnt = New Font(fnts, fntSizeSmall, fntStyle)
            Else
                fnt = New Font(fnts, CSng(fntSizeSmall * 0.7), fntStyle)
            End If
            xrCell.TextAlignment = RepColumns(i).ContentAlignment
            xrCell.Font = fnt
            xrRow.Cells.Add(xrCell)
        Next
        xrRow.Padding = New PaddingInfo(3, 3, 5, 5)

        rep = New XRTable
        rep.BeginInit()
        ' Table width follows the same fit-to-page choice as the cell sizing, so the header and
        ' data tables line up.
        rep.WidthF = If(fitToPage, contentWidth, reportWidth)
        rep.Rows.Add(xrRow)
        rep.EndInit()

        Dim recTable As New XRTable
        recTable.WidthF = If(fitToPage, contentWidth, reportWidth)
        recTable.BeginInit()

        For i As Integer = 0 To grd.VisibleRowCount - 1
            Dim node As TreeListNode = grd.View.GetNodeByVisibleIndex(i)
            Dim ri As Integer = node.RowHandle
            ' IsChecked is nullable. A node with no checked state yields Nothing, which the If
            ' below treats as not selected, so with a selection only nodes explicitly checked are
            ' printed.
            Dim isSelected As Boolean? = If(usingSelectedRows, node.IsChecked, False)

            If isSelected Or Not usingSelectedRows Then
                xrRow = New XRTableRow
                If lines Then
                    xrRow.BorderColor = Color.LightSteelBlue
                Else
                    xrRow.BorderColor = Color.White
                End If

                xrRow.Borders = BorderSide.All
                For j As Integer = 0 To RepColumns.Count - 1
                    xrCell = New XRTableCell
                    Dim value As Object = Nothing
                    If RepColumns(j).FieldName <> "" Then
                        value = grd.GetCellValue(ri, RepColumns(j).FieldName)
                    End If
                    ' Cell text is chosen in this order: empty for null values or image columns,
                    ' then the column's DisplayFormat, then raw text for Boolean columns, then
                    ' ToString.
                    If IsNothing(value) OrElse RepColumns(j).IsImage Then
                        xrCell.Text = ""
                    ElseIf (RepColumns(j).DisplayFormat <> "") Then
                        xrCell.Text = String.Format(RepColumns(j).DisplayFormat, value)
                    ElseIf RepColumns(j).BooleanBased Then
                        xrCell.Text = value.ToString
                        ' Boolean cells keep "True"/"False" text, and BooleantoString replaces it
                        ' with localized Yes/No when the cell is printed.
                        AddHandler xrCell.BeforePrint, New PrintEventHandler(AddressOf BooleantoString)
                    Else
                        xrCell.Text = value.ToString
                    End If

                    ' A column with zero width gets no explicit size or weight and keeps the
                    ' table's default sizing.
                    If RepColumns(j).WidthF > 0 Then
                        If fitToPage Then
                            xrCell.Weight = RepColumns(j).WidthF
                        Else
                            xrCell.WidthF = RepColumns(j).WidthF
                        End If
                    End If
                    fntStyle = Nothing
                    fntStyle = System.Drawing.FontStyle.Regular

                    If Not isPreview Then
                        fnt = New Font(fnts, fntSizeSmall, fntStyle)
                    Else
                        fnt = New Font(fnts, CSng(fntSizeSmall * coefForHead), fntStyle)
                    End If
                    xrCell.Font = fnt
                    xrCell.TextAlignment = RepColumns(j).ContentAlignment
                    ' The Excel export format is the display format with its "{0:" and "}" wrapper
                    ' removed, e.g. "{0:N2}" gives "N2", and an empty format gives "".
                    xrCell.XlsxFormatString = Replace(RepColumns(j).DisplayFormat, "{0:", "")
                    xrCell.XlsxFormatString = Replace(xrCell.XlsxFormatString, "}", "")

                    If j = 0 Then
                        ' Left padding of the first cell grows by indFirst per tree level, e.g.
                        ' level 2 is indented by 20, matching the widening added to the first
                        ' column.
                        xrCell.Padding = New PaddingInfo(node.Level * indFirst, 0, 0, 0)
                    End If
                    xrRow.Cells.Add(xrCell)
                Next
                recTable.Rows.Add(xrRow)
            End If
        Next

        recTable.EndInit()

        ' The column-header table and the data table each get their own DetailReportBand, added in
        ' this order so the headers print before the rows.
        Dim rb As New DetailReportBand
        Dim band As New DetailBand
        band.Controls.Add(rep)
        ' Each band's height is set to its table's height so the band encloses the whole table.
        band.HeightF = rep.HeightF
        rb.Bands.Add(band)
        xrep.Bands.Add(rb)

        band = New DetailBand
        band.Controls.Add(recTable)
        band.HeightF = recTable.HeightF
        Dim rb1 As New DetailReportBand
        rb1.Bands.Add(band)
        xrep.Bands.Add(rb1)

        Dim summTable As New XRTable
        summTable.WidthF = reportWidth
        summTable.Padding = New PaddingInfo(3, 3, 1, 1)
        ' Repeats the fit-to-page decision for the summary table from the same inputs, so summary
        ' cells use the same Weight or width mode as the data rows.
        If summTable.WidthF > contentWidth AndAlso pi.FitToPage AndAlso isPreview Then
            fitToPage = True
            summTable.WidthF = contentWidth
        Else
            fitToPage = False
        End If
        summTable.BeginInit()

        fntStyle = Nothing
        fntStyle = System.Drawing.FontStyle.Bold
        If Not isPreview Then
            fnt = New Font(fnts, fntSizeSmall, fntStyle)
        Else
            fnt = New Font(fnts, CSng(fntSizeSmall * coefForHead), fntStyle)
        End If

        'проверяем суммирование
        'определяем что проверять
        Dim sumSum, sumAvg, sumCount, sumMax, sumMin, sumOnlyColValue As Boolean
        sumSum = False
        sumAvg = False
        sumCount = False
        sumMax = False
        sumMin = False
        sumOnlyColValue = False
        ' Decides which summary rows to print. Only visible total summaries on a visible field
        ' count. Sum, Average, Count, Max and Min are used only when no rows are selected, and
        ' Custom is used only when rows are selected.
        For ti As Integer = 0 To grd.TotalSummary.Count - 1
            Dim ts As TreeListSummaryItem = grd.TotalSummary(ti)
            If ts.Visible Then
                Dim visi As Boolean = False
                For Each col As ColumnBase In view.VisibleColumns
                    If col.FieldName = ts.FieldName Then
                        visi = True
                        Exit For
                    End If
                Next
                If visi Then
                    If ts.SummaryType = DevExpress.Data.SummaryItemType.Sum AndAlso Not usingSelectedRows Then
                        sumSum = True
                    ElseIf ts.SummaryType = DevExpress.Data.SummaryItemType.Average AndAlso Not usingSelectedRows Then
                        sumAvg = True
                    ElseIf ts.SummaryType = DevExpress.Data.SummaryItemType.Count AndAlso Not usingSelectedRows Then
                        sumCount = True
                    ElseIf ts.SummaryType = DevExpress.Data.SummaryItemType.Max AndAlso Not usingSelectedRows Then
                        sumMax = True
                    ElseIf ts.SummaryType = DevExpress.Data.SummaryItemType.Min AndAlso Not usingSelectedRows Then
                        sumMin = True
                    ElseIf ts.SummaryType = DevExpress.Data.SummaryItemType.Custom Then
                        If usingSelectedRows Then
                            sumOnlyColValue = True
                        End If
                    End If
                End If
            End If
        Next

        ' One Sum row. Each cell lists every Sum total of its grid column, one per line, formatted
        ' with the column's DisplayFormat when present.
        If sumSum Then
            xrRow = New XRTableRow
            xrRow.BackColor = Color.LightGray
            xrRow.Borders = BorderSide.All

            If lines Then
                xrRow.BorderColor = Color.LightSteelBlue
            Else
                xrRow.BorderColor = Color.White
            End If
            xrRow.Padding = New PaddingInfo(3, 3, 3, 3)
            xrRow.Font = fnt

            For i As Integer = 0 To RepColumns.Count - 1
                xrCell = New XRTableCell
                xrCell.Padding = New PaddingInfo(3, 3, 3, 3)
                xrCell.Text = ""
                xrCell.Multiline = True
                If fitToPage Then
                    xrCell.Weight = RepColumns(i).WidthF
                Else
                    xrCell.WidthF = RepColumns(i).WidthF
                End If

                Dim gi As Integer = RepColumns(i).GridIndex
                Dim col As TreeListColumn = grd.Columns(gi)
                ' A column with no total summaries gets the "Total" label in the first cell and
                ' blank text elsewhere. A column whose summaries are all of other types stays
                ' blank.
                If col.HasTotalSummaries Then
                    For ci As Integer = 0 To col.TotalSummaries.Count - 1
                        Dim cs As GridTotalSummaryData = col.TotalSummaries(ci)
                        If cs.Item.SummaryType = DevExpress.Data.SummaryItemType.Sum Then
                            If xrCell.Text <> "" Then
                                xrCell.Text += vbCrLf
                            End If
                            ' When the summary belongs to a different column than the report
                            ' column, its header caption and a colon are placed before the value.
                            If cs.Column.FieldName <> RepColumns(i).FieldName Then
                                xrCell.Text += cs.Column.HeaderCaption.ToString & ":"
                            End If
                            Dim val As Object = cs.Value
                            If Not IsNothing(val) Then
                                If Not IsNothing(cs.Column.EditSettings) AndAlso cs.Column.EditSettings.DisplayFormat <> "" Then
                                    xrCell.Text += String.Format(cs.Column.EditSettings.DisplayFormat, val)
                                Else
                                    xrCell.Text += val.ToString
                                End If
                                xrCell.TextAlignment = RepColumns(i).ContentAlignment
                            End If
                        End If
                    Next
                Else
                    If i = 0 Then
                        xrCell.Text = Resources.Total
                    Else
                        xrCell.Text = ""
                    End If
                End If

                xrRow.Cells.Add(xrCell)
            Next
            summTable.Rows.Add(xrRow)
        End If

        ' Average row, built the same way as the Sum row but from Average totals and labelled with
        ' the average caption.
        If sumAvg Then
            xrRow = New XRTableRow
            xrRow.BackColor = Color.LightGray
            xrRow.Borders = BorderSide.All
            If lines Then
                xrRow.BorderColor = Color.LightSteelBlue
            Else
                xrRow.BorderColor = Color.White
            End If

            xrRow.Padding = New PaddingInfo(3, 3, 3, 3)
            xrRow.Font = fnt

            For i As Integer = 0 To RepColumns.Count - 1
                xrCell = New XRTableCell
                xrCell.Padding = New PaddingInfo(3, 3, 3, 3)
                xrCell.Multiline = True
                If fitToPage Then
                    xrCell.Weight = RepColumns(i).WidthF
                Else
                    xrCell.WidthF = RepColumns(i).WidthF
                End If

                Dim gi As Integer = RepColumns(i).GridIndex
                Dim col As TreeListColumn = grd.Columns(gi)
                If col.HasTotalSummaries Then
                    For ci As Integer = 0 To col.TotalSummaries.Count - 1
                        Dim cs As GridTotalSummaryData = col.TotalSummaries(ci)
                        If cs.Item.SummaryType = DevExpress.Data.SummaryItemType.Average Then
                            If xrCell.Text <> "" Then
                                xrCell.Text += vbCrLf
                            End If
                            If cs.Column.FieldName <> RepColumns(i).FieldName Then
                                xrCell.Text += cs.Column.HeaderCaption.ToString & ":"
                            End If
                            Dim val As Object = cs.Value
                            If Not IsNothing(val) Then
                                If Not IsNothing(cs.Column.EditSettings) AndAlso cs.Column.EditSettings.DisplayFormat <> "" Then
                                    xrCell.Text += String.Format(cs.Column.EditSettings.DisplayFormat, val)
                                Else
                                    xrCell.Text += val.ToString
                                End If
                                xrCell.TextAlignment = RepColumns(i).ContentAlignment
                            End If
                        End If
                    Next
                Else
                    If i = 0 Then
                        xrCell.Text = Resources.GridSummaryAvg
                    Else
                        xrCell.Text = ""
                    End If
                End If

                xrRow.Cells.Add(xrCell)
            Next
            summTable.Rows.Add(xrRow)
        End If

        ' Count row; it uses larger top and bottom row padding (5) than the Sum and Average rows.
        If sumCount Then
            xrRow = New XRTableRow
            xrRow.BackColor = Color.LightGray
            xrRow.Borders = BorderSide.All
            If lines Then
                xrRow.BorderColor = Color.LightSteelBlue
            Else
                xrRow.BorderColor = Color.White
            End If
            xrRow.Padding = New PaddingInfo(3, 3, 5, 5)
            xrRow.Font = fnt

            For i As Integer = 0 To RepColumns.Count - 1
                xrCell = New XRTableCell
                xrCell.Padding = New PaddingInfo(3, 3, 3, 3)
                xrCell.Multiline = True
                If fitToPage Then
                    xrCell.Weight = RepColumns(i).WidthF
                Else
                    xrCell.WidthF = RepColumns(i).WidthF
                End If

                Dim gi As Integer = RepColumns(i).GridIndex
                Dim col As TreeListColumn = grd.Columns(gi)
                If col.HasTotalSummaries Then
                    For ci As Integer = 0 To col.TotalSummaries.Count - 1
                        Dim cs As GridTotalSummaryData = col.TotalSummaries(ci)
                        If cs.Item.SummaryType = DevExpress.Data.SummaryItemType.Count Then
                            If xrCell.Text <> "" Then
                                xrCell.Text += vbCrLf
                            End If
                            If cs.Column.FieldName <> RepColumns(i).FieldName Then
                                xrCell.Text += cs.Column.HeaderCaption.ToString & ":"
                            End If
                            Dim val As Object = cs.Value
                            If Not IsNothing(val) Then
                                ' Count totals ignore the column's display format and always use
                                ' DecimalExtension.GetCurrencyFormat(16, 0).
                                xrCell.Text += String.Format("{0:" & DecimalExtension.GetCurrencyFormat(16, 0) & "}", val)
                                xrCell.TextAlignment = RepColumns(i).ContentAlignment
                            End If
                        End If
                    Next
                Else
                    If i = 0 Then
                        xrCell.Text = Resources.GridSummaryCount
                    Else
                        xrCell.Text = ""
                    End If
                End If

                xrRow.Cells.Add(xrCell)
            Next
            summTable.Rows.Add(xrRow)
        End If

        ' Max row, built like the Sum row from Max totals.
        If sumMax Then
            xrRow = New XRTableRow
            xrRow.BackColor = Color.LightGray
            xrRow.Borders = BorderSide.All
            If lines Then
                xrRow.BorderColor = Color.LightSteelBlue
            Else
                xrRow.BorderColor = Color.White
            End If
            xrRow.Padding = New PaddingInfo(3, 3, 5, 5)
            xrRow.Font = fnt

            For i As Integer = 0 To RepColumns.Count - 1
                xrCell = New XRTableCell
                xrCell.Padding = New PaddingInfo(3, 3, 3, 3)
                xrCell.Multiline = True
                If fitToPage Then
                    xrCell.Weight = RepColumns(i).WidthF
                Else
                    xrCell.WidthF = RepColumns(i).WidthF
                End If

                Dim gi As Integer = RepColumns(i).GridIndex
                Dim col As TreeListColumn = grd.Columns(gi)
                If col.HasTotalSummaries Then
                    For ci As Integer = 0 To col.TotalSummaries.Count - 1
                        Dim cs As GridTotalSummaryData = col.TotalSummaries(ci)
                        If cs.Item.SummaryType = DevExpress.Data.SummaryItemType.Max Then
                            If xrCell.Text <> "" Then
                                xrCell.Text += vbCrLf
                            End If
                            If cs.Column.FieldName <> RepColumns(i).FieldName Then
                                xrCell.Text += cs.Column.HeaderCaption.ToString & ":"
                            End If
                            Dim val As Object = cs.Value
                            If Not IsNothing(val) Then
                                If Not IsNothing(cs.Column.EditSettings) AndAlso cs.Column.EditSettings.DisplayFormat <> "" Then
                                    xrCell.Text += String.Format(cs.Column.EditSettings.DisplayFormat, val)
                                Else
                                    xrCell.Text += val.ToString
                                End If
                                xrCell.TextAlignment = RepColumns(i).ContentAlignment
                            End If
                        End If
                    Next
                Else
                    If i = 0 Then
                        xrCell.Text = Resources.GridSummaryMax
                    Else
                        xrCell.Text = ""
                    End If
                End If

                xrRow.Cells.Add(xrCell)
            Next
            summTable.Rows.Add(xrRow)
        End If

        ' Min row, built like the Sum row from Min totals.
        If sumMin Then
            xrRow = New XRTableRow
            xrRow.BackColor = Color.LightGray
            xrRow.Borders = BorderSide.All
            If lines Then
                xrRow.BorderColor = Color.LightSteelBlue
            Else
                xrRow.BorderColor = Color.White
            End If
            xrRow.Padding = New PaddingInfo(3, 3, 5, 5)
            xrRow.Font = fnt

            For i As Integer = 0 To RepColumns.Count - 1
                xrCell = New XRTableCell
                xrCell.Padding = New PaddingInfo(3, 3, 3, 3)
                xrCell.Multiline = True
                If fitToPage Then
                    xrCell.Weight = RepColumns(i).WidthF
                Else
                    xrCell.WidthF = RepColumns(i).WidthF
                End If

                Dim gi As Integer = RepColumns(i).GridIndex
                Dim col As TreeListColumn = grd.Columns(gi)
                If col.HasTotalSummaries Then
                    For ci As Integer = 0 To col.TotalSummaries.Count - 1
                        Dim cs As GridTotalSummaryData = col.TotalSummaries(ci)
                        If cs.Item.SummaryType = DevExpress.Data.SummaryItemType.Min Then
                            If xrCell.Text <> "" Then
                                xrCell.Text += vbCrLf
                            End If
                            If cs.Column.FieldName <> RepColumns(i).FieldName Then
                                xrCell.Text += cs.Column.HeaderCaption.ToString & ":"
                            End If
                            Dim val As Object = cs.Value
                            If Not IsNothing(val) Then
                                If Not IsNothing(cs.Column.EditSettings) AndAlso cs.Column.EditSettings.DisplayFormat <> "" Then
                                    xrCell.Text += String.Format(cs.Column.EditSettings.DisplayFormat, val)
                                Else
                                    xrCell.Text += val.ToString
                                End If
                                xrCell.TextAlignment = RepColumns(i).ContentAlignment
                            End If
                        End If
                    Next
                Else
                    If i = 0 Then
                        xrCell.Text = Resources.GridSummaryMin
                    Else
                        xrCell.Text = ""
                    End If
                End If
                xrRow.Cells.Add(xrCell)
            Next
            summTable.Rows.Add(xrRow)
        End If

        ' Printed only for a selection; shows the Custom totals, with the "Total" label in the
        ' first cell of a column that has no summaries.
        If sumOnlyColValue Then
            xrRow = New XRTableRow
            xrRow.BackColor = Color.LightGray
            xrRow.Borders = BorderSide.All
            If lines Then
                xrRow.BorderColor = Color.LightSteelBlue
            Else
                xrRow.BorderColor = Color.White
            End If
            xrRow.Padding = New PaddingInfo(3, 3, 3, 3)
            xrRow.Font = fnt

            For i As Integer = 0 To RepColumns.Count - 1
                xrCell = New XRTableCell

                xrCell.Padding = New PaddingInfo(3, 3, 3, 3)
                xrCell.Text = ""
                xrCell.Multiline = True
                If fitToPage Then
                    xrCell.Weight = RepColumns(i).WidthF
                Else
                    xrCell.WidthF = RepColumns(i).WidthF
                End If

                Dim gi As Integer = RepColumns(i).GridIndex
                Dim col As TreeListColumn = grd.Columns(gi)
                If col.HasTotalSummaries Then
                    For ci As Integer = 0 To col.TotalSummaries.Count - 1
                        Dim cs As GridTotalSummaryData = col.TotalSummaries(ci)
                        If cs.Item.SummaryType = DevExpress.Data.SummaryItemType.Custom Then
                            If xrCell.Text <> "" Then
                                xrCell.Text += vbCrLf
                            End If
                            If cs.Column.FieldName <> RepColumns(i).FieldName Then
                                xrCell.Text += cs.Column.HeaderCaption.ToString & ":"
                            End If
                            Dim val As Object = cs.Value
                            If Not IsNothing(val) Then
                                If Not IsNothing(cs.Column.EditSettings) AndAlso cs.Column.EditSettings.DisplayFormat <> "" Then
                                    xrCell.Text += String.Format(cs.Column.EditSettings.DisplayFormat, val)
                                Else
                                    xrCell.Text += val.ToString
                                End If
                                xrCell.TextAlignment = RepColumns(i).ContentAlignment
                            End If
                        End If
                    Next
                Else
                    If i = 0 Then
                        xrCell.Text = Resources.Total
                    Else
                        xrCell.Text = ""
                    End If
                End If
                xrRow.Cells.Add(xrCell)
            Next
            summTable.Rows.Add(xrRow)
        End If

        summTable.EndInit()
        ' The summary table goes into a third DetailReportBand after the data rows.
        rb1 = New DetailReportBand
        band = New DetailBand
        rb1.Bands.Add(band)
        band.Controls.Add(summTable)
        band.HeightF = summTable.HeightF
        xrep.Bands.Add(rb1)

        Dim pgInfo As New XRPageInfo
        Dim pgInfo2 As New XRPageInfo
        ' The footer is cleared and set to height 0, and it grows to 29 only if a date or page
        ' number box is added.
        xrep.RepPageFooter.Controls.Clear()
        xrep.RepPageFooter.Height = 0
        pgInfo2.Size = New System.Drawing.Size(313, 23)

        ' Date box of fixed size 313 x 23, bottom-left, added only when PrintDate is set.
        If pi.PrintDate Then
            xrep.RepPageFooter.Controls.AddRange(New XRPageInfo() {pgInfo2})
            pgInfo2.Font = fnt
            pgInfo2.Name = "xrPageInfo1"
            pgInfo2.Padding = New PaddingInfo(2, 2, 0, 0, 100.0!)
            pgInfo2.PageInfo = CType(16, DevExpress.XtraPrinting.PageInfo)
            pgInfo2.TextAlignment = TextAlignment.BottomLeft
            xrep.RepPageFooter.Height = 29
        End If
        xrep.RepPageFooter.Name = "PageFooter"

        ' Page number box, right-aligned, starting after the 313-wide date area even when no date
        ' box was added, and filling the rest of the content width.
        If pi.PrintPageNumbers Then
            xrep.RepPageFooter.Controls.AddRange(New XRPageInfo() {pgInfo})
            pgInfo.Font = fnt
            pgInfo.Format = "{0} / {1} "
            pgInfo.Name = "xrPageInfo2"
            pgInfo.TextAlignment = TextAlignment.BottomRight
            pgInfo.LeftF = pgInfo2.WidthF
            pgInfo.WidthF = contentWidth - pgInfo2.WidthF
            xrep.RepPageFooter.Height = 29
        End If

        If ExportName <> "" Then
            xrep.Name = ExportName
        End If

        ' CreateDocument renders the pages before the printing system is given to the preview
        ' form.
        xrep.CreateDocument()
        If showReport Then
            xrl.PrintingSystem = xrep.PrintingSystem
            xrl.Show()
        End If

        Return xrep

    End Function

    ''' <summary>
    ''' True only when the first visible column has at least one total summary of a non-Custom type;
    ''' False when there are no visible columns, no summaries, or only Custom ones.
    ''' </summary>
    Private Function FirstColumnSummaryExist(ByVal treeView As DevExpress.Xpf.Grid.TreeListView) As Boolean
        If treeView.VisibleColumns.Count = 0 Then
            Return False
        End If

        Dim col As DevExpress.Xpf.Grid.ColumnBase = treeView.VisibleColumns(0)
        If Not IsNothing(col.TotalSummaries) AndAlso col.TotalSummaries.Count > 0 Then
            For Each ts As GridTotalSummaryData In col.TotalSummaries
                If ts.Item.SummaryType <> DevExpress.Data.SummaryItemType.Custom Then
                    Return True
                End If
            Next
        End If

        Return False
    End Function

    Private Sub BooleantoString(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintEventArgs)
        ' Exactly "True" becomes the localized Yes text; any other text, including "False",
        ' becomes No.
        If CType(sender, XRTableCell).Text = "True" Then
            CType(sender, XRTableCell).Text = Resources.Yes
        Else
            CType(sender, XRTableCell).Text = Resources.No
        End If
    End Sub


    ''' <summary>
    ''' Builds an empty DataTable with one column per report column, named by FieldName. Decimal
    ''' unbound grid columns become Decimal; Nullable(Of T) field types are stored as T, since
    ''' DataColumn does not accept Nullable types.
    ''' </summary>
    Private Function CreateDataTable(ByVal repColumns As List(Of AsTableReportColumn), ByVal tvp As TreeViewPanel) As DataTable
        Dim dt As New DataTable
        For i As Integer = 0 To repColumns.Count - 1
            If tvp.InnerTree.Columns(repColumns(i).GridIndex).UnboundType = DevExpress.Data.UnboundColumnType.Decimal Then
                dt.Columns.Add(repColumns(i).FieldName, GetType(Decimal))
            Else
                If IsNothing(Nullable.GetUnderlyingType(tvp.InnerTree.Columns(repColumns(i).GridIndex).FieldType)) Then
                    dt.Columns.Add(repColumns(i).FieldName, tvp.InnerTree.Columns(repColumns(i).GridIndex).FieldType)
                Else
                    dt.Columns.Add(repColumns(i).FieldName, Nullable.GetUnderlyingType(tvp.InnerTree.Columns(repColumns(i).GridIndex).FieldType))
                End If
            End If
        Next
        Return dt
    End Function


    ''' <summary>
    ''' Returns one value per report column for the given row handle, in RepColumns order; for an
    ''' empty column list the array has a single Nothing element.
    ''' </summary>
    Private Function GetTableRow(ByVal rowhandle As Integer, ByVal RepColumns As List(Of AsTableReportColumn),
                                 ByVal tvp As TreeViewPanel) As Object()
        Dim item As Object = tvp.GetRow(rowhandle)
        Dim objects(0) As Object
        Dim ctr As Integer = 0
        For i As Integer = 0 To RepColumns.Count - 1
            If ctr > 0 Then
                ' The array grows by one slot per column, keeping earlier values, so its length
                ' ends equal to RepColumns.Count.
                ReDim Preserve objects(0 To ctr)
            End If
            If tvp.InnerTree.Columns(RepColumns(i).GridIndex).UnboundType = DevExpress.Data.UnboundColumnType.Decimal Then
                ' For Decimal unbound columns, the value is read through IDynamicValue when the
                ' row object implements it, and otherwise from the tree cell.
                Dim iu As IDynamicValue = TryCast(item, IDynamicValue)
                If Not IsNothing(iu) Then
                    objects(ctr) = iu.GetDynamicValue(RepColumns(i).FieldName)
                Else
                    objects(ctr) = tvp.InnerTree.GetCellValue(rowhandle, tvp.InnerTree.Columns(RepColumns(i).GridIndex))
                End If
            Else
                objects(ctr) = tvp.InnerTree.GetCellValue(rowhandle, tvp.InnerTree.Columns(RepColumns(i).GridIndex))
            End If
            ctr += 1
        Next
        Return objects
    End Function

End Class
