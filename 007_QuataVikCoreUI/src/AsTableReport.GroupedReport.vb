' Turns the rows, groups and summaries currently shown in a DevExpress WPF grid into an
' XtraReports document, and can open it in a print preview window. CreateGroupedReport does the
' work in order: it reads page settings from PrintInfo and writes a title and filter header. It
' then picks and sizes the report columns and walks the grid's visible rows. Group rows become
' fixed table rows, and each run of data rows becomes a data-bound band fed by a DataTable.
' CreateDataTable and GetTableRow must agree on column order, because each row array is added by
' position, with two trailing columns for indent padding and font. Total-summary rows and a page
' footer close the report.
Imports System.Drawing
Imports DevExpress.XtraPrinting
Imports DevExpress.Data
Imports DevExpress.XtraPrinting.Preview
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Editors.Settings
Imports DevExpress.XtraReports.UI
Imports System.Collections.ObjectModel

''' <summary>
''' Базовый класс для выгрузки данных из табличных частей
''' </summary>
Public Class AsTableReport
    ''' <summary>
    ''' Holds the report built by the latest CreateGroupedReport call. Each call replaces it with a
    ''' fresh ReportGrid, and the page footer code reaches it through Me.xrep, so after a call the
    ''' returned object and this field are the same instance.
    ''' </summary>
    Private xrep As New ReportGrid
    ''' <summary>
    ''' Used both as the PrintInfo key that supplies margins, orientation and print flags, and as
    ''' the report's Name whenever it is non-empty.
    ''' </summary>
    Public Property ExportName As String

    ''' <summary>
    ''' Gives xrep an instance before any report is built; CreateGroupedReport discards it and
    ''' creates its own.
    ''' </summary>
    Public Sub New()
        xrep = New ReportGrid
    End Sub

    ''' <summary>
    ''' Builds the report from the grid exactly as it is displayed now: visible rows only, with the
    ''' current grouping, expand state, filter and summaries. ShowReport opens the result in a new
    ''' preview window. IsPreview chooses the screen layout (11-pt base font, lines only when
    ''' PrintInfo asks, fit-to-page allowed) or the print layout (9-pt base font, lines always, no
    ''' fit-to-page). Bands are appended in this order: title header, caption band, alternating
    ''' data-bound and group-row bands, then totals.
    ''' </summary>
    Public Function CreateGroupedReport(dVPanel As DataViewPanel, ShowReport As Boolean, Optional IsPreview As Boolean = True) As ReportGrid
        Dim InnerGrid As GridControl = dVPanel.InnerGrid
        Dim View As IPanelView = InnerGrid.View
        ' Tree lists skip no leading column, and they get per-row indentation and bold parent rows
        ' through the bound Level and Font columns.
        Dim IsTreeView As Boolean = (TypeOf View Is TreeListView)
        ' Distinct group levels seen among the group rows above the first data row. A grouped
        ' column becomes a report column only if its level is listed here.
        Dim GroupFooterSummaryRow As New ObservableCollection(Of Integer)
        ' Field names already placed in RepColumns. It keeps a grouped column from being added a
        ' second time by the visible-column pass.
        Dim GroupColumns As New ObservableCollection(Of String)
        Dim filterExist As Boolean
        Dim RepColumns As New List(Of AsTableReportColumn)
        Dim RepTable As New XRTable
        Dim RepWidth As Single = 0
        Dim RepRow As XRTableRow
        Dim RepCell As XRTableCell
        ' Stays True only when no visible row is a data row, that is, when every group is
        ' collapsed. In that case only summary columns are kept, and group rows print white and
        ' regular instead of light gray and bold.
        Dim Evencolor As Boolean = True
        Dim PageWidth As Single
        Dim FitToPageExist As Boolean
        ' Base font size: 11 in preview and 9 in print. Title, caption, data and totals sizes are
        ' all derived from it.
        Dim TMinHeight As Integer = If(IsPreview, 11, 9)
        Dim tablestyle As FontStyle = FontStyle.Regular
        Dim tableFont As Font
        Dim t, tIndex As Integer
        Dim StartVisibleGroupColumnIndex As Integer = 0
        Dim ContainerDataTable As DataTable = Nothing
        Dim tcontainer As XRTable = Nothing
        Dim containerExist As Boolean = False
        Dim xViewForm As PrintPreviewFormEx = New PrintPreviewFormEx
        ' The preview window title joins the company name from the hosting settings with the panel
        ' caption.
        xViewForm.Text = Settings.HostingEnvironment.BOS.CoreParams.CompanyName & " " & dVPanel.Caption.ToString
        xrep = New ReportGrid
        xrep.isPreview = IsPreview
        xrep.PaperKind = System.Drawing.Printing.PaperKind.A4
        Dim printparam As New PrintInfo(ExportName)
        xrep.Name = ExportName
        ' Grid lines are drawn in light steel blue when PrintInfo asks for them, and always when
        ' printing. Otherwise the borders remain but are white.
        Dim LineExist As Boolean = (printparam.ShowLines Or Not IsPreview)
        ' Left and right margins come from PrintInfo, multiplied by 100.
        xrep.Margins.Left = CSng(printparam.MarginLeft * 100)
        xrep.Margins.Right = CSng(printparam.MarginRight * 100)
        ' Top and bottom margins from PrintInfo are applied only on ZigzagShop;
        ' elsewhere the report keeps its own.
        If SettingsHelper.SystemType = SystemTypes.ZigzagShop Then
            xrep.TopMargin.HeightF = CInt(printparam.MarginTop * 100)
            xrep.BottomMargin.HeightF = CInt(printparam.MarginBottom * 100)
        End If
        ' Any PaperOrientation other than the exact string Landscape gives portrait.
        If printparam.PaperOrientation = "Landscape" Then
            xrep.Landscape = True
        Else
            xrep.Landscape = False
        End If
        ' Usable width between the margins, against which every later width calculation is
        ' measured. It is read after Landscape is set, so it reflects the chosen orientation.
        PageWidth = xrep.PageWidth - xrep.Margins.Left - xrep.Margins.Right
        RepTable.Padding = New PaddingInfo(3, 3, 1, 1)
        RepTable.BeginInit()
        RepTable.WidthF = PageWidth
        Dim FontCaptionSize As Double = 0.65
        Dim repTitleLines As String()
        ' Each line of the panel's ReportTitle becomes its own table row, split on the platform
        ' newline.
        repTitleLines = Split(dVPanel.ReportTitle, vbNewLine)
        tablestyle = FontStyle.Bold
        ' A selection filters the output only on ungrouped grids, so the selected-only path and
        ' the group-row path never run in the same call.
        filterExist = dVPanel.GetSelectedAny AndAlso Not dVPanel.InnerGrid.IsGrouped

        Dim FontFromLine As String = Settings.HostingEnvironment.FontFamily.Source
        Dim PrintHeader As String
        Dim PrintReportHeader As Boolean
        PrintHeader = printparam.PrintHeader

        ' Extra title lines print when PrintInfo says Always, or says PrintIfOpen while the
        ' details panel is visible. Otherwise only the first line is kept.
        If PrintHeader = "Always" OrElse (PrintHeader = "PrintIfOpen" AndAlso dVPanel.InnerDetailsPanel.IsVisible) Then
            PrintReportHeader = True
        Else
            PrintReportHeader = False
        End If

        ' Only the first line falls back to the panel caption; empty later lines print as blank
        ' rows.
        If repTitleLines(0) = "" Then
            repTitleLines(0) = dVPanel.Caption.ToString
        End If

        For l As Integer = 0 To UBound(repTitleLines)
            RepRow = New XRTableRow
            RepRow.WidthF = PageWidth
            PrintHeader = repTitleLines(l).ToString
            RepCell = New XRTableCell
            RepCell.Text = PrintHeader
            tablestyle = FontStyle.Bold
            ' The first line is the main title: 11 pt in preview, and 9 × 1.4 = 12.6 pt in print.
            ' Later lines use 8 pt in preview and 9 pt in print.
            If l = 0 Then
                If Not IsPreview Then
                    tableFont = New Font(FontFromLine, CSng(TMinHeight * 1.4), tablestyle)
                Else
                    tableFont = New Font(FontFromLine, TMinHeight, tablestyle)
                End If
            Else
                tableFont = New Font(FontFromLine, If(IsPreview, 8, TMinHeight), tablestyle)
            End If

            ' The second line gets extra top padding to separate it from the main title.
            If l = 1 Then
                RepCell.Padding = New PaddingInfo(3, 3, 5, 1)
            End If

            RepCell.TextAlignment = TextAlignment.TopLeft
            RepCell.Font = tableFont
            RepRow.Cells.Add(RepCell)
            RepTable.Rows.Add(RepRow)
            ' Stops after the main title when the extra header lines are not wanted.
            If l = 0 AndAlso Not PrintReportHeader Then
                Exit For
            End If
        Next

        ' Adds the grid's filter expression as a readable line. This happens only when an
        ' expression exists, PrintInfo enables it and the filter is active.
        If Not InnerGrid.FilterString = "" AndAlso printparam.PrintFilterCondition AndAlso InnerGrid.IsFilterEnabled Then
            RepRow = New XRTableRow
            RepRow.WidthF = PageWidth
            PrintHeader = Space(3) + My.Resources.FilterCondition + "  - " & vbNewLine & InnerGrid.FilterString
            ' Cleans up the text: True and False become the localized yes and no words, and '#'
            ' characters are removed. The bracketed field name of the first grid column becomes
            ' the selected-rows label, and every other field name becomes its header caption.
            ' These are plain substring replacements over the whole expression.
            PrintHeader = Replace(PrintHeader, "True", My.Resources.Yes)
            PrintHeader = Replace(PrintHeader, "False", My.Resources.No)
            PrintHeader = Replace(PrintHeader, "#", "")
            PrintHeader = Replace(PrintHeader, "[" & InnerGrid.Columns.Item(0).FieldName & "]", "[" & My.Resources.SelectedRows & "]")

            For f = 1 To InnerGrid.Columns.Count - 1
                PrintHeader = Replace(PrintHeader, "[" & InnerGrid.Columns.Item(f).FieldName & "]", "[" & InnerGrid.Columns.Item(f).HeaderCaption.ToString & "]")

            Next

            RepCell = New XRTableCell
            RepCell.Text = PrintHeader
            RepCell.Multiline = True
            tablestyle = FontStyle.Bold
            tableFont = New Font(FontFromLine, 8, tablestyle)
            RepCell.Padding = New PaddingInfo(3, 3, 5, 1)
            RepCell.TextAlignment = TextAlignment.TopLeft
            RepCell.Font = tableFont
            RepCell.WidthF = PageWidth
            RepRow.Cells.Add(RepCell)
            RepRow.Padding = RepCell.Padding
            RepTable.Rows.Add(RepRow)
        End If
        RepTable.EndInit()
        ' The title table goes into the report header band, so it prints before any data band.
        xrep.RepHeader.Controls.AddRange(New XRControl() {RepTable})

        ' With no visible rows the report holds only the header. It is generated, optionally
        ' shown, and returned without caption or total bands.
        If InnerGrid.VisibleRowCount = 0 Then

            If ExportName <> "" Then
                xrep.Name = ExportName
            End If
            xrep.CreateDocument()
            If ShowReport Then
                xViewForm.PrintingSystem = xrep.PrintingSystem
                xViewForm.Show()
            End If

            Return xrep

        End If

        ' Group rows have negative handles, so this scans from the top until the first data row
        ' and records each new group level, up to the number of grouped columns. Example: grouping
        ' by two columns, fully expanded, gives a level-0 row, a level-1 row and then a data row,
        ' so both levels are recorded. With every group collapsed only level 0 appears, the loop
        ' reaches the end, and Evencolor stays True.
        For tIndex = 0 To InnerGrid.VisibleRowCount - 1
            t = InnerGrid.GetRowHandleByVisibleIndex(tIndex)
            If t >= 0 Then
                Evencolor = False
                Exit For
            Else
                If TypeOf View Is MyTableView Then
                    If GroupFooterSummaryRow.Count < DirectCast(View, MyTableView).GroupedColumns.Count Then
                        Dim rs As Integer = InnerGrid.GetRowLevelByRowHandle(t)
                        If Not GroupFooterSummaryRow.Contains(rs) Then
                            GroupFooterSummaryRow.Add(rs)
                        End If
                    End If
                End If
            End If
        Next

        RepWidth = 0

        ' When the first real column carries a non-custom total, an empty 150-wide column is put
        ' in front. A column with totals never shows the label that otherwise goes into the first
        ' cell of each totals row.
        If FirstColumnSummaryExist(View) Then
            Dim ezcol As New AsTableReportColumn
            ezcol.FieldName = ""
            ezcol.Header = ""
            ezcol.VisibleIndex = 0
            ezcol.WidthF = 150
            ezcol.IsSummary = False
            ezcol.IsGroupColumn = False
            RepColumns.Add(ezcol)
        End If

        ' Grouped columns come first, in GroupedColumns order, but only those whose level was
        ' recorded above. Width is the on-screen width when the column is also visible, otherwise
        ' 200. GridIndex locates the column in InnerGrid.Columns for the later type and format
        ' lookups.
        Dim mtview As MyTableView = TryCast(View, MyTableView)
        If mtview IsNot Nothing Then

            For s As Integer = 0 To mtview.GroupedColumns.Count - 1

                Dim glevel As Integer = DirectCast(View, MyTableView).GroupedColumns.Item(s).GroupLevel
                If GroupFooterSummaryRow.Contains(glevel) Then
                    Dim xc As New AsTableReportColumn
                    With xc
                        .FieldName = mtview.GroupedColumns.Item(s).FieldName
                        .Header = mtview.GroupedColumns.Item(s).HeaderCaption.ToString
                        GroupColumns.Add(.FieldName)
                        .VisibleIndex = -1
                        For i As Integer = 0 To mtview.VisibleColumns.Count - 1
                            If mtview.VisibleColumns.Item(i).FieldName = xc.FieldName Then
                                .VisibleIndex = i
                                .WidthF = mtview.VisibleColumns.Item(i).ActualDataWidth
                                Exit For
                            End If
                        Next
                        For j As Integer = 0 To InnerGrid.Columns.Count - 1
                            If InnerGrid.Columns(j).FieldName = xc.FieldName Then
                                .GridIndex = j
                                Exit For
                            End If
                        Next
                        If .WidthF = 0 Then
                            .WidthF = 200
                        End If

                        .IsSummary = False
                        .IsGroupColumn = True
                    End With

                    RepColumns.Add(xc)

                End If

            Next
        End If
        ' Table views skip their first visible column, while tree views start at index 0.
        If IsTreeView Then
            StartVisibleGroupColumnIndex = 0
        Else
            StartVisibleGroupColumnIndex = 1
        End If

        ' Adds each remaining visible column once, skipping the Selected column and any grouped
        ' column already placed. A column counts as a summary column when at least one visible
        ' group summary targets its field.
        For s As Integer = StartVisibleGroupColumnIndex To View.GetVisibleColumns.Count - 1

            If Not GroupColumns.Contains(View.GetVisibleColumns(s).FieldName) Then

                If Not View.GetVisibleColumns(s).FieldName = "Selected" Then
                    Dim xc As New AsTableReportColumn
                    With xc
                        .FieldName = View.GetVisibleColumns(s).FieldName
                        .Header = View.GetVisibleColumns(s).HeaderCaption.ToString
                        GroupColumns.Add(View.GetVisibleColumns(s).FieldName)
                        .WidthF = View.GetVisibleColumns(s).ActualDataWidth
                        .VisibleIndex = s
                        .IsSummary = False

                        For i As Integer = 0 To InnerGrid.GroupSummary.Count - 1
                            If InnerGrid.GroupSummary(i).FieldName = View.GetVisibleColumns(s).FieldName Then
                                If InnerGrid.GroupSummary(i).Visible Then
                                    .IsSummary = True
                                    Exit For
                                End If

                            End If
                        Next

                        For c As Integer = 0 To InnerGrid.Columns.Count - 1
                            If InnerGrid.Columns(c).FieldName = xc.FieldName Then
                                .GridIndex = c
                                Exit For
                            End If
                        Next
                        .IsGroupColumn = False
                    End With

                    ' Kept when data rows are visible or when the column holds group summaries,
                    ' and only if GetColumntype returns a known type.
                    If Not Evencolor OrElse xc.IsSummary Then
                        ' Картинки пока не выгружаем
                        If dVPanel.GetColumntype(View.GetVisibleColumns(s).Name) <> DataColumnType.Unknown Then
                            RepColumns.Add(xc)
                        End If
                    End If
                End If

            End If

        Next

        ' Caption row: light blue with all four borders. Its cells are added after the widths are
        ' settled.
        RepRow = New XRTableRow
        RepRow.BackColor = Color.LightBlue
        RepRow.Borders = DevExpress.XtraPrinting.BorderSide.Left Or DevExpress.XtraPrinting.BorderSide.Right Or DevExpress.XtraPrinting.BorderSide.Top Or DevExpress.XtraPrinting.BorderSide.Bottom
        If LineExist Then
            RepRow.BorderColor = Color.LightSteelBlue
        Else
            RepRow.BorderColor = Color.White
        End If

        Dim Summstartindex As Integer = 0
        Dim p As Integer = -1
        Dim ColWidthSum As Single = 0
        RepWidth = 0
        Dim DelimerVert As Integer
        ' When group summaries exist, the first column is widened to at least 70.
        If InnerGrid.GroupSummary.Count > 0 AndAlso RepColumns.Count > 0 AndAlso RepColumns(0).WidthF < 70 Then
            RepColumns(0).WidthF = 70
        End If
        ' Width pass. Columns are laid left to right in page-wide strips. When the next column
        ' would overflow the current strip, the leftover space is shared among the strip's
        ' columns. Example: PageWidth 700 with widths 300, 300 and 200. At the third column 600 +
        ' 200 > 700, so the spare 100 is split 50/50, giving 350 and 350. The 200 column starts a
        ' new strip, and RepWidth ends at 900.
        For a = 0 To RepColumns.Count - 1
            Dim tColParam = RepColumns(a)

            ' A column wider than the page is clamped to the page width. Because of this the first
            ' column can never trigger the redistribution, while p is still -1.
            If tColParam.WidthF > PageWidth Then
                tColParam.WidthF = PageWidth
            End If

            If ColWidthSum < PageWidth And ColWidthSum + tColParam.WidthF > PageWidth Then
                ' s11 is the part that does not split evenly, and it goes to RepColumns(a - 1),
                ' the last column of the closing strip. Example: with 101 left over across 2
                ' columns, s11 = 1, each column gets 50, and the last one gets the extra 1.
                Dim s11 As Single = (PageWidth - ColWidthSum) Mod (p - Summstartindex + 1)
                DelimerVert = CInt((PageWidth - ColWidthSum - s11) / (p - Summstartindex + 1))
                For i = Summstartindex To p
                    RepColumns(i).WidthF = RepColumns(i).WidthF + DelimerVert
                    RepWidth = RepWidth + DelimerVert
                Next
                RepColumns(a - 1).WidthF = RepColumns(a - 1).WidthF + s11
                RepWidth = RepWidth + s11
                ColWidthSum = 0
                Summstartindex = p + 1
            ElseIf ColWidthSum = PageWidth Then
                ColWidthSum = 0
            End If
            p = p + 1
            ColWidthSum = ColWidthSum + RepColumns(a).WidthF
            RepWidth = RepWidth + RepColumns(a).WidthF

            ' Sets format and alignment. Columns with EditSettings take its DisplayFormat and
            ' horizontal alignment, with Stretch mapped to justified. Columns without EditSettings
            ' are centered if boolean-based, or flagged as images and centered if their type is
            ' Unknown, and left-aligned otherwise.
            With tColParam
                Dim tC As GridColumn = InnerGrid.Columns(.GridIndex)
                Dim editSet As BaseEditSettings = tC.EditSettings
                If editSet IsNot Nothing Then
                    .DisplayFormat = editSet.DisplayFormat
                    Select Case editSet.HorizontalContentAlignment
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
                    Dim gridcol As MyGridColumn = InnerGrid.Columns(.GridIndex)
                    If gridcol.isBooleanBased Then
                        RepColumns(a).BooleanBased = True
                        .ContentAlignment = TextAlignment.TopCenter
                    ElseIf dVPanel.GetColumntype(gridcol.Name) = DataColumnType.Unknown Then
                        RepColumns(a).IsImage = True
                        .ContentAlignment = TextAlignment.MiddleCenter
                    Else
                        .ContentAlignment = TextAlignment.TopLeft
                    End If

                End If
            End With
        Next
        RepTable = New XRTable
        RepTable.BeginInit()
        Dim RepTableContainer As New XRTable

        ' Fit-to-page applies only in preview, when PrintInfo enables it and the columns are wider
        ' than the page. Tables then take PageWidth and cells use Weight, so widths act as
        ' proportions. Example: with RepWidth 900 on a 700 page, a 350 column prints about 272
        ' wide. Otherwise cells keep absolute widths.
        If RepWidth > PageWidth And printparam.FitToPage AndAlso IsPreview = True Then
            FitToPageExist = True
        Else
            FitToPageExist = False
        End If

        RepTableContainer.WidthF = If(FitToPageExist, PageWidth, RepWidth)
        RepTable.WidthF = If(FitToPageExist, PageWidth, RepWidth)
        ' Creates the DataTable for a data run that may start before any group row. Its layout is
        ' RepColumns followed by Level and Font.
        ContainerDataTable = CreateDataTable(RepColumns, dVPanel)
        ' Caption cells are bold: 11 × 0.7 = 7.7 pt in preview and 9 pt in print. Each is aligned
        ' like its column's content.
        For k = 0 To RepColumns.Count - 1
            RepCell = New XRTableCell
            RepCell.Text = RepColumns(k).Header
            RepCell.WordWrap = True
            If FitToPageExist Then
                RepCell.Weight = RepColumns(k).WidthF
            Else
                RepCell.WidthF = RepColumns(k).WidthF
            End If
            tablestyle = Nothing
            tablestyle = FontStyle.Bold
            If Not IsPreview Then
                tableFont = New Font(FontFromLine, TMinHeight, tablestyle)
            Else
                tableFont = New Font(FontFromLine, CSng(TMinHeight * 0.7), tablestyle)
            End If

            RepCell.TextAlignment = RepColumns(k).ContentAlignment
            RepCell.Font = tableFont
            RepRow.Cells.Add(RepCell)
        Next

        RepRow.Padding = New PaddingInfo(3, 3, 5, 5)
        RepTable.Rows.Add(RepRow)
        RepTable.EndInit()

        ' Puts the caption row in its own detail report band, added before any row band.
        Dim containerM As New DetailReportBand
        Dim containerB As New DetailBand
        containerM.Bands.Add(containerB)
        containerB.Controls.Add(RepTable)
        containerB.HeightF = RepTable.HeightF
        xrep.Bands.Add(containerM)

        ' Main pass over visible rows. Group rows become static cells in tcontainer. Consecutive
        ' data rows go into ContainerDataTable and are printed by one bound template row in
        ' RepTableContainer. Each switch between the two kinds closes the open table into a new
        ' DetailReportBand, so the bands keep the on-screen row order.
        For j = 0 To InnerGrid.VisibleRowCount - 1
            RepRow = New XRTableRow
            If LineExist Then
                RepRow.BorderColor = Color.LightSteelBlue
                If IsPreview Then
                    RepRow.Borders = DevExpress.XtraPrinting.BorderSide.Left Or DevExpress.XtraPrinting.BorderSide.Right Or DevExpress.XtraPrinting.BorderSide.Bottom
                Else
                    RepRow.Borders = DevExpress.XtraPrinting.BorderSide.Left Or DevExpress.XtraPrinting.BorderSide.Right Or DevExpress.XtraPrinting.BorderSide.Top Or DevExpress.XtraPrinting.BorderSide.Bottom
                End If
            Else
                RepRow.BorderColor = Color.White
                RepRow.Borders = DevExpress.XtraPrinting.BorderSide.Left Or DevExpress.XtraPrinting.BorderSide.Right Or DevExpress.XtraPrinting.BorderSide.Top Or DevExpress.XtraPrinting.BorderSide.Bottom
            End If
            RepRow.Borders = DevExpress.XtraPrinting.BorderSide.Left Or DevExpress.XtraPrinting.BorderSide.Right Or DevExpress.XtraPrinting.BorderSide.Top Or DevExpress.XtraPrinting.BorderSide.Bottom
            Dim vrowhandle As Integer

            vrowhandle = InnerGrid.GetRowHandleByVisibleIndex(j)
            ' Opening a group run: first flush the data run collected so far as a data-bound band,
            ' but only if it received a template row. Then start a fresh static table that follows
            ' the same fit-to-page rule.
            If InnerGrid.IsGroupRowHandle(vrowhandle) Then

                If Not containerExist Then
                    If Not IsNothing(RepTableContainer) Then
                        If RepTableContainer.Rows.Count > 0 Then
                            RepTableContainer.EndInit()
                            containerM = New DetailReportBand
                            containerM.DataMember = ""
                            containerM.DataSource = ContainerDataTable
                            containerB = New DetailBand
                            containerM.Bands.Add(containerB)
                            containerB.Controls.Add(RepTableContainer)
                            containerB.HeightF = RepTableContainer.HeightF
                            xrep.Bands.Add(containerM)
                        End If
                    End If
                    tcontainer = New XRTable
                    tcontainer.WidthF = RepWidth
                    If tcontainer.WidthF > PageWidth And printparam.FitToPage AndAlso IsPreview = True Then
                        FitToPageExist = True
                        tcontainer.WidthF = PageWidth
                    Else
                        FitToPageExist = False
                    End If
                    tcontainer.BeginInit()
                    containerExist = True
                End If

                ' One static cell per report column for this group row. It is gray and bold when
                ' data rows exist, and white and regular when every group is collapsed.
                For k = 0 To RepColumns.Count - 1
                    RepCell = New XRTableCell
                    If Evencolor Then
                        RepCell.BackColor = Color.White
                    Else
                        RepCell.BackColor = Color.LightGray
                    End If
                    If Not RepColumns(k).IsSummary Then
                        ' Non-summary cells show the group row's value for that field. They are
                        ' empty for null values and for image columns.
                        Dim EText As Object = InnerGrid.GetCellValue(vrowhandle, RepColumns(k).FieldName)
                        ' группировочные колонки
                        If IsNothing(EText) OrElse RepColumns(k).IsImage Then
                            RepCell.Text = ""
                        Else

                            ' In MyTableView, a column with a GroupInterval takes the displayed
                            ' group text instead, matched by header caption among the captions the
                            ' view reports for this row. If nothing matches, the cell is left
                            ' empty. Other views use DisplayFormat or the raw value, and booleans
                            ' are localized at print time by BooleantoString.
                            If TypeOf View Is MyTableView Then

                                If Not IsNothing(InnerGrid.Columns(RepColumns(k).GridIndex).GroupInterval) Then
                                    Dim cs = DirectCast(View, MyTableView).MyGetGroupRowDisplayText(vrowhandle)
                                    Dim fieldcaptions = DirectCast(View, MyTableView).MyGetGroupRowCaptions(vrowhandle)
                                    For g = 0 To fieldcaptions.Count - 1
                                        If fieldcaptions(g) = RepColumns(k).Header Then
                                            RepCell.Text = cs(g)
                                            Exit For
                                        Else
                                            RepCell.Text = ""
                                        End If
                                    Next
                                End If
                            Else
                                If Not RepColumns(k).DisplayFormat = "" Then
                                    RepCell.Text = String.Format(RepColumns(k).DisplayFormat, EText)
                                Else
                                    If RepColumns(k).BooleanBased Then
                                        RepCell.Text = EText.ToString
                                        AddHandler RepCell.BeforePrint, AddressOf BooleantoString
                                    Else
                                        RepCell.Text = EText.ToString
                                    End If

                                End If
                            End If


                            RepCell.TextAlignment = RepColumns(k).ContentAlignment
                        End If

                    Else

                        ' Summary cells list every visible group summary whose field is this
                        ' column, one per line. Each line is prefixed by its localized kind (none
                        ' for Sum) and formatted with the column's DisplayFormat when there is
                        ' one. Example: Sum and Count on the same column give the sum on the first
                        ' line, then the count label, a colon and the count on the second.
                        RepCell.Text = ""

                        For f = 0 To InnerGrid.GroupSummary.Count - 1
                            If InnerGrid.GroupSummary(f).Visible Then
                                Dim g As GridSummaryItem = InnerGrid.GroupSummary(f)

                                RepCell.Multiline = True

                                RepCell.TextAlignment = RepColumns(k).ContentAlignment
                                If g.FieldName = RepColumns(k).FieldName Then
                                    Dim SummHeaderText As String

                                    Select Case g.SummaryType
                                        Case SummaryItemType.Sum
                                            SummHeaderText = ""
                                            ' Sets the Excel export format for numeric summaries;
                                            ' Count uses zero decimals.
                                            RepCell.XlsxFormatString = DecimalExtension.GetCurrencyFormat(16, 2)
                                        Case SummaryItemType.Average
                                            SummHeaderText = My.Resources.GridSummaryAvg & ": "
                                            RepCell.XlsxFormatString = DecimalExtension.GetCurrencyFormat(16, 2)
                                        Case SummaryItemType.Max
                                            SummHeaderText = My.Resources.GridSummaryMax & ": "
                                            RepCell.XlsxFormatString = DecimalExtension.GetCurrencyFormat(16, 2)
                                        Case SummaryItemType.Min
                                            SummHeaderText = My.Resources.GridSummaryMin & ": "
                                            RepCell.XlsxFormatString = DecimalExtension.GetCurrencyFormat(16, 2)
                                        Case SummaryItemType.Count
                                            SummHeaderText = My.Resources.GridSummaryCount & ": "
                                            RepCell.XlsxFormatString = DecimalExtension.GetCurrencyFormat(16, 0)
                                        Case Else
                                            SummHeaderText = ""
                                    End Select
                                    Dim GSum = InnerGrid.GetGroupSummaryValue(vrowhandle, g)
                                    RepCell.Text = RepCell.Text & If(RepCell.Text = "", "", vbNewLine) & SummHeaderText
                                    If Not IsNothing(GSum) Then
                                        If Not RepColumns(k).DisplayFormat = "" Then
                                            RepCell.Text = RepCell.Text & String.Format(RepColumns(k).DisplayFormat, GSum)
                                        Else
                                            RepCell.Text = RepCell.Text & GSum.ToString
                                        End If

                                    End If
                                End If
                            End If
                        Next
                    End If
                    ' Columns of zero width keep the cell's default width.
                    If RepColumns(k).WidthF > 0 Then
                        If FitToPageExist Then
                            RepCell.Weight = RepColumns(k).WidthF
                        Else
                            RepCell.WidthF = RepColumns(k).WidthF
                        End If

                    End If
                    tablestyle = Nothing
                    If Evencolor Then
                        tablestyle = FontStyle.Regular
                    Else
                        tablestyle = FontStyle.Bold
                    End If
                    If Not IsPreview Then
                        tableFont = New Font(FontFromLine, TMinHeight, tablestyle)

                    Else
                        tableFont = New Font(FontFromLine, CSng(TMinHeight * 0.7), tablestyle)
                    End If

                    RepCell.Font = tableFont
                    RepRow.Cells.Add(RepCell)
                Next

                ' The finished group row joins the static table, which stays open until the next
                ' data row or the end of the loop.
                tcontainer.Rows.Add(RepRow)
            Else

                ' Вывод промежуточных итогов при печати
                If containerExist Then

                    ' Closing a group run: the static table becomes its own band, and a new
                    ' DataTable and bound table are started for the data rows that follow.
                    containerExist = False
                    tcontainer.EndInit()
                    containerM = New DetailReportBand
                    containerB = New DetailBand
                    containerM.Bands.Add(containerB)
                    containerB.Controls.Add(tcontainer)
                    containerB.HeightF = tcontainer.HeightF
                    xrep.Bands.Add(containerM)
                    ContainerDataTable = CreateDataTable(RepColumns, dVPanel)
                    RepTableContainer = New XRTable
                    RepTableContainer.WidthF = RepWidth
                    RepTableContainer.Padding = New PaddingInfo(3, 3, 1, 1)
                    If RepTableContainer.WidthF > PageWidth And printparam.FitToPage AndAlso IsPreview = True Then
                        FitToPageExist = True

                        RepTableContainer.WidthF = PageWidth
                    Else
                        FitToPageExist = False
                    End If

                    RepTableContainer.BeginInit()
                End If

                ' Gets this row's values in RepColumns order, followed by its indent and font. The
                ' font is 11 × 0.65 = 7.15 pt in preview and 9 pt in print.
                Dim RowArray = GetTableRow(vrowhandle, RepColumns, dVPanel, FontFromLine, If(IsPreview, TMinHeight * FontCaptionSize, TMinHeight))
                ' With a selection filter, only rows whose Selected cell is checked are added;
                ' otherwise every data row is added.
                If (filterExist AndAlso CBool(dVPanel.InnerGrid.GetCellValue(vrowhandle, "Selected"))) OrElse Not filterExist Then
                    ContainerDataTable.Rows.Add(RowArray)
                    ' The template row is built once per run, when the first row arrives. Later
                    ' rows only add DataTable rows, which the band repeats through the bindings.
                    ' Text binds to the field and Font to the Font column. In tree views the first
                    ' cell's Padding also binds to Level, which indents it.
                    If ContainerDataTable.Rows.Count = 1 Then
                        For k = 0 To RepColumns.Count - 1
                            RepCell = New XRTableCell
                            If k = 0 Then
                                If IsTreeView Then
                                    Dim VisibleBinding As New XRBinding("Padding", Nothing, "Level")
                                    RepCell.DataBindings.AddRange(New XRBinding() {VisibleBinding})
                                End If
                            End If

                            Dim fontbinding As New XRBinding("Font", Nothing, "Font")
                            RepCell.DataBindings.AddRange(New XRBinding() {fontbinding})
                            Dim ValueBinding As New XRBinding("Text", Nothing, RepColumns(k).FieldName)
                            If Not RepColumns(k).DisplayFormat = "" Then
                                ValueBinding.FormatString = RepColumns(k).DisplayFormat
                            End If
                            RepCell.DataBindings.AddRange(New XRBinding() {ValueBinding})
                            'Если выгружаем в Excel, то выгружаем данные из гридконтрола, на данный момент просто удаляем расширение c форматом данных
                            RepCell.XlsxFormatString = Replace(RepColumns(k).DisplayFormat, "{0:", "")
                            ' Example: a DisplayFormat of {0:N2} leaves N2 as the Excel format
                            ' string.
                            RepCell.XlsxFormatString = Replace(RepCell.XlsxFormatString, "}", "")

                            If RepColumns(k).BooleanBased Then
                                AddHandler RepCell.BeforePrint, AddressOf BooleantoString
                            End If
                            RepCell.TextAlignment = RepColumns(k).ContentAlignment
                            If RepColumns(k).WidthF > 0 Then
                                If FitToPageExist Then
                                    RepCell.Weight = RepColumns(k).WidthF
                                Else
                                    RepCell.WidthF = RepColumns(k).WidthF
                                End If

                            End If

                            RepRow.Cells.Add(RepCell)
                        Next
                        RepTableContainer.Rows.Add(RepRow)
                    End If
                End If
            End If
        Next


        ' After the loop, the table that is still open gets closed. That is either the data-bound
        ' table, with its DataTable as source, or the static group table. The data band is added
        ' even when its table has no rows.
        If Not containerExist Then
            RepTableContainer.EndInit()
            containerM = New DetailReportBand
            containerB = New DetailBand
            containerM.Bands.Add(containerB)
            containerM.DataMember = ""
            containerM.DataSource = ContainerDataTable
            containerB.Controls.Add(RepTableContainer)
            containerB.HeightF = RepTableContainer.HeightF
            xrep.Bands.Add(containerM)
        Else
            tcontainer.EndInit()
            containerM = New DetailReportBand
            containerB = New DetailBand
            containerM.Bands.Add(containerB)
            containerB.Controls.Add(tcontainer)
            containerB.HeightF = tcontainer.HeightF
            xrep.Bands.Add(containerM)
        End If

        ' Totals table, built from the grid's total summaries with the same widths and fit-to-page
        ' rule as the rows above. It is bold, at 7.15 pt in preview and 9 pt in print.
        RepTable = New XRTable
        RepTable.WidthF = RepWidth
        RepTable.Padding = New PaddingInfo(3, 3, 1, 1)
        If RepTable.WidthF > PageWidth And printparam.FitToPage AndAlso IsPreview = True Then
            FitToPageExist = True
            RepTable.WidthF = PageWidth
        Else
            FitToPageExist = False
        End If

        RepTable.BeginInit()
        tablestyle = Nothing
        tablestyle = FontStyle.Bold
        If Not IsPreview Then
            tableFont = New Font(FontFromLine, TMinHeight, tablestyle)
        Else
            tableFont = New Font(FontFromLine, CSng(TMinHeight * FontCaptionSize), tablestyle)
        End If

        Dim HasTotalSum, HasTotalAvg, HasTotalCount, HasMax, HasMin, HasCustom As Boolean
        ' Decides which totals rows to print. Only summaries that are visible and sit on a visible
        ' column count. Sum, average, count, max and min rows appear only without a selection
        ' filter, and the custom row appears only with one.
        For k = 0 To InnerGrid.TotalSummary.Count - 1

            Dim c As GridSummaryItem = InnerGrid.TotalSummary(k)
            If c.Visible Then

                Dim Visible As Boolean = False
                Dim fieldname As String = c.FieldName
                For Each col In View.GetVisibleColumns
                    If col.FieldName = fieldname Then
                        Visible = True
                        Exit For
                    End If
                Next
                If Visible Then
                    If c.SummaryType = SummaryItemType.Sum AndAlso Not filterExist Then
                        HasTotalSum = True
                    ElseIf c.SummaryType = SummaryItemType.Average AndAlso Not filterExist Then
                        HasTotalAvg = True
                    ElseIf c.SummaryType = SummaryItemType.Count AndAlso Not filterExist Then
                        HasTotalCount = True
                    ElseIf c.SummaryType = SummaryItemType.Max AndAlso Not filterExist Then
                        HasMax = True
                    ElseIf c.SummaryType = SummaryItemType.Min AndAlso Not filterExist Then
                        HasMin = True
                    ElseIf c.SummaryType = SummaryItemType.Custom Then
                        If filterExist Then
                            HasCustom = True
                        End If

                    End If
                End If
            End If
            c = Nothing
        Next

        ' Sum row: each cell lists its grid column's Sum totals, one per line. A line is prefixed
        ' with the summary column's caption when that column differs from the report column, and
        ' formatted with that column's DisplayFormat. Columns without totals are blank, except the
        ' first, which carries the Total label.
        If HasTotalSum Then

            RepRow = New XRTableRow
            RepRow.BackColor = Color.LightGray
            RepRow.Borders = DevExpress.XtraPrinting.BorderSide.Left Or DevExpress.XtraPrinting.BorderSide.Right Or DevExpress.XtraPrinting.BorderSide.Top Or DevExpress.XtraPrinting.BorderSide.Bottom
            If LineExist Then
                RepRow.BorderColor = Color.LightSteelBlue
            Else
                RepRow.BorderColor = Color.White
            End If
            RepRow.Padding = New PaddingInfo(3, 3, 3, 3)

            RepRow.Font = tableFont
            For k = 0 To RepColumns.Count - 1

                RepCell = New XRTableCell
                RepCell.Padding = New PaddingInfo(3, 3, 3, 3)
                RepCell.Text = ""
                RepCell.Multiline = True
                If FitToPageExist Then
                    RepCell.Weight = RepColumns(k).WidthF
                Else
                    RepCell.WidthF = RepColumns(k).WidthF
                End If

                Dim ColIndex As Integer = RepColumns(k).GridIndex
                If InnerGrid.Columns(ColIndex).HasTotalSummaries Then
                    For Each TotSumm In InnerGrid.Columns(ColIndex).TotalSummaries
                        If TotSumm.Item.SummaryType = SummaryItemType.Sum Then
                            If Not RepCell.Text = "" Then
                                RepCell.Text = RepCell.Text & vbNewLine
                            End If
                            If Not TotSumm.Column.FieldName = RepColumns(k).FieldName Then
                                RepCell.Text = RepCell.Text & TotSumm.Column.HeaderCaption.ToString & ":"
                            End If

                            Dim cs = TotSumm.Value
                            If Not IsNothing(cs) Then
                                If Not IsNothing(TotSumm.Column.EditSettings) AndAlso Not TotSumm.Column.EditSettings.DisplayFormat = "" Then
                                    RepCell.Text = RepCell.Text & String.Format(TotSumm.Column.EditSettings.DisplayFormat, cs)
                                Else
                                    RepCell.Text = RepCell.Text & cs.ToString
                                End If
                                RepCell.TextAlignment = RepColumns(k).ContentAlignment
                            End If
                        End If
                    Next
                Else
                    If k = 0 Then
                        RepCell.Text = My.Resources.Total
                    Else
                        RepCell.Text = ""
                    End If

                End If
                RepRow.Cells.Add(RepCell)
            Next
            RepTable.Rows.Add(RepRow)
        End If
        ' Average row, built like the Sum row from Average totals, with the average label in the
        ' first column.
        If HasTotalAvg Then

            RepRow = New XRTableRow
            RepRow.BackColor = Color.LightGray
            RepRow.Borders = DevExpress.XtraPrinting.BorderSide.Left Or DevExpress.XtraPrinting.BorderSide.Right Or DevExpress.XtraPrinting.BorderSide.Top Or DevExpress.XtraPrinting.BorderSide.Bottom
            If LineExist Then
                RepRow.BorderColor = Color.LightSteelBlue
            Else
                RepRow.BorderColor = Color.White
            End If
            RepRow.Padding = New PaddingInfo(3, 3, 3, 3)

            RepRow.Font = tableFont
            For k = 0 To RepColumns.Count - 1

                RepCell = New XRTableCell
                RepCell.Padding = New PaddingInfo(3, 3, 3, 3)
                RepCell.Multiline = True
                If FitToPageExist Then
                    RepCell.Weight = RepColumns(k).WidthF
                Else
                    RepCell.WidthF = RepColumns(k).WidthF
                End If

                Dim ColIndex As Integer = RepColumns(k).GridIndex
                If InnerGrid.Columns(ColIndex).HasTotalSummaries Then
                    For Each TotSumm In InnerGrid.Columns(ColIndex).TotalSummaries
                        If TotSumm.Item.SummaryType = SummaryItemType.Average Then
                            If Not RepCell.Text = "" Then
                                RepCell.Text = RepCell.Text & vbNewLine
                            End If
                            If Not TotSumm.Column.FieldName = RepColumns(k).FieldName Then
                                RepCell.Text = RepCell.Text & TotSumm.Column.HeaderCaption.ToString & ":"
                            End If
                            Dim cs = TotSumm.Value
                            If Not IsNothing(cs) Then
                                If Not IsNothing(TotSumm.Column.EditSettings) AndAlso Not TotSumm.Column.EditSettings.DisplayFormat = "" Then
                                    RepCell.Text = RepCell.Text & String.Format(TotSumm.Column.EditSettings.DisplayFormat, cs)
                                Else
                                    RepCell.Text = RepCell.Text & cs.ToString
                                End If
                                RepCell.TextAlignment = RepColumns(k).ContentAlignment
                            End If
                        End If
                    Next
                Else
                    If k = 0 Then
                        RepCell.Text = My.Resources.GridSummaryAvg
                    Else
                        RepCell.Text = ""
                    End If

                End If
                RepRow.Cells.Add(RepCell)
            Next
            RepTable.Rows.Add(RepRow)
        End If
        ' Count row. Counts always use the zero-decimal currency format, wrapped as {0:...}, never
        ' the column's DisplayFormat.
        If HasTotalCount Then

            RepRow = New XRTableRow

            RepRow.BackColor = Color.LightGray
            RepRow.Borders = DevExpress.XtraPrinting.BorderSide.Left Or DevExpress.XtraPrinting.BorderSide.Right Or DevExpress.XtraPrinting.BorderSide.Top Or DevExpress.XtraPrinting.BorderSide.Bottom
            If LineExist Then
                RepRow.BorderColor = Color.LightSteelBlue
            Else
                RepRow.BorderColor = Color.White
            End If
            RepRow.Padding = New PaddingInfo(3, 3, 5, 5)

            RepRow.Font = tableFont
            For k = 0 To RepColumns.Count - 1
                RepCell = New XRTableCell
                RepCell.Padding = New PaddingInfo(3, 3, 3, 3)

                RepCell.Multiline = True
                If FitToPageExist Then
                    RepCell.Weight = RepColumns(k).WidthF
                Else
                    RepCell.WidthF = RepColumns(k).WidthF
                End If

                Dim ColIndex As Integer = RepColumns(k).GridIndex
                If InnerGrid.Columns(ColIndex).HasTotalSummaries Then
                    For Each TotSumm In InnerGrid.Columns(ColIndex).TotalSummaries
                        If TotSumm.Item.SummaryType = SummaryItemType.Count Then
                            If Not RepCell.Text = "" Then
                                RepCell.Text = RepCell.Text & vbNewLine
                            End If
                            If Not TotSumm.Column.FieldName = RepColumns(k).FieldName Then
                                RepCell.Text = RepCell.Text & TotSumm.Column.HeaderCaption.ToString & ":"
                            End If
                            Dim cs = TotSumm.Value
                            If Not IsNothing(cs) Then
                                RepCell.Text = RepCell.Text & String.Format("{0:" & DecimalExtension.GetCurrencyFormat(16, 0) & "}", cs)
                                RepCell.TextAlignment = RepColumns(k).ContentAlignment

                            End If
                        End If
                    Next
                Else
                    If k = 0 Then
                        RepCell.Text = My.Resources.GridSummaryCount
                    Else
                        RepCell.Text = ""
                    End If

                End If
                RepRow.Cells.Add(RepCell)
            Next
            RepTable.Rows.Add(RepRow)
        End If
        ' Max row, laid out like the Sum row, with the max label in the first column.
        If HasMax Then

            RepRow = New XRTableRow
            RepRow.BackColor = Color.LightGray
            RepRow.Borders = DevExpress.XtraPrinting.BorderSide.Left Or DevExpress.XtraPrinting.BorderSide.Right Or DevExpress.XtraPrinting.BorderSide.Top Or DevExpress.XtraPrinting.BorderSide.Bottom
            If LineExist Then
                RepRow.BorderColor = Color.LightSteelBlue
            Else
                RepRow.BorderColor = Color.White
            End If
            RepRow.Padding = New PaddingInfo(3, 3, 5, 5)

            RepRow.Font = tableFont
            For k = 0 To RepColumns.Count - 1

                RepCell = New XRTableCell
                RepCell.Padding = New PaddingInfo(3, 3, 3, 3)
                RepCell.Multiline = True
                If FitToPageExist Then
                    RepCell.Weight = RepColumns(k).WidthF
                Else
                    RepCell.WidthF = RepColumns(k).WidthF
                End If

                Dim ColIndex As Integer = RepColumns(k).GridIndex
                If InnerGrid.Columns(ColIndex).HasTotalSummaries Then
                    For Each TotSumm In InnerGrid.Columns(ColIndex).TotalSummaries
                        If TotSumm.Item.SummaryType = SummaryItemType.Max Then
                            If Not RepCell.Text = "" Then
                                RepCell.Text = RepCell.Text & vbNewLine
                            End If
                            If Not TotSumm.Column.FieldName = RepColumns(k).FieldName Then
                                RepCell.Text = RepCell.Text & TotSumm.Column.HeaderCaption.ToString & ":"
                            End If
                            Dim cs = TotSumm.Value
                            If Not IsNothing(cs) Then
                                If Not IsNothing(TotSumm.Column.EditSettings) AndAlso Not TotSumm.Column.EditSettings.DisplayFormat = "" Then
                                    RepCell.Text = RepCell.Text & String.Format(TotSumm.Column.EditSettings.DisplayFormat, cs)
                                Else
                                    RepCell.Text = RepCell.Text & cs.ToString
                                End If
                                RepCell.TextAlignment = RepColumns(k).ContentAlignment
                            End If
                        End If
                    Next
                Else
                    If k = 0 Then
                        RepCell.Text = My.Resources.GridSummaryMax
                    Else
                        RepCell.Text = ""
                    End If

                End If
                RepRow.Cells.Add(RepCell)
            Next
            RepTable.Rows.Add(RepRow)
        End If
        ' Min row, laid out like the Sum row, with the min label in the first column.
        If HasMin Then

            RepRow = New XRTableRow
            RepRow.BackColor = Color.LightGray
            RepRow.Borders = DevExpress.XtraPrinting.BorderSide.Left Or DevExpress.XtraPrinting.BorderSide.Right Or DevExpress.XtraPrinting.BorderSide.Top Or DevExpress.XtraPrinting.BorderSide.Bottom
            If LineExist Then
                RepRow.BorderColor = Color.LightSteelBlue
            Else
                RepRow.BorderColor = Color.White
            End If

            RepRow.Padding = New PaddingInfo(3, 3, 5, 5)

            RepRow.Font = tableFont
            For k = 0 To RepColumns.Count - 1
                RepCell = New XRTableCell
                RepCell.Padding = New PaddingInfo(3, 3, 3, 3)
                RepCell.Multiline = True
                If FitToPageExist Then
                    RepCell.Weight = RepColumns(k).WidthF
                Else
                    RepCell.WidthF = RepColumns(k).WidthF
                End If


                Dim ColIndex As Integer = RepColumns(k).GridIndex
                If InnerGrid.Columns(ColIndex).HasTotalSummaries Then
                    For Each TotSumm In InnerGrid.Columns(ColIndex).TotalSummaries
                        If TotSumm.Item.SummaryType = SummaryItemType.Min Then
                            If Not RepCell.Text = "" Then
                                RepCell.Text = RepCell.Text & vbNewLine
                            End If
                            If Not TotSumm.Column.FieldName = RepColumns(k).FieldName Then
                                RepCell.Text = RepCell.Text & TotSumm.Column.HeaderCaption.ToString & ":"
                            End If
                            Dim cs = TotSumm.Value
                            If Not IsNothing(cs) Then
                                If Not IsNothing(TotSumm.Column.EditSettings) AndAlso Not TotSumm.Column.EditSettings.DisplayFormat = "" Then
                                    RepCell.Text = RepCell.Text & String.Format(TotSumm.Column.EditSettings.DisplayFormat, cs)
                                Else
                                    RepCell.Text = RepCell.Text & cs.ToString
                                End If
                                RepCell.TextAlignment = RepColumns(k).ContentAlignment
                            End If
                        End If
                    Next
                Else
                    If k = 0 Then
                        RepCell.Text = My.Resources.GridSummaryMin
                    Else
                        RepCell.Text = ""
                    End If

                End If
                RepRow.Cells.Add(RepCell)
            Next
            RepTable.Rows.Add(RepRow)
        End If
        ' Custom-summary row, printed only when a selection filter is on. Its first column falls
        ' back to the Total label.
        If HasCustom Then
            RepRow = New XRTableRow
            RepRow.BackColor = Color.LightGray
            RepRow.Borders = DevExpress.XtraPrinting.BorderSide.Left Or DevExpress.XtraPrinting.BorderSide.Right Or DevExpress.XtraPrinting.BorderSide.Top Or DevExpress.XtraPrinting.BorderSide.Bottom
            If LineExist Then
                RepRow.BorderColor = Color.LightSteelBlue
            Else
                RepRow.BorderColor = Color.White
            End If

            RepRow.Padding = New PaddingInfo(3, 3, 3, 3)

            RepRow.Font = tableFont
            For k = 0 To RepColumns.Count - 1
                RepCell = New XRTableCell
                RepCell.Padding = New PaddingInfo(3, 3, 3, 3)
                RepCell.Text = ""
                RepCell.Multiline = True
                If FitToPageExist Then
                    RepCell.Weight = RepColumns(k).WidthF
                Else
                    RepCell.WidthF = RepColumns(k).WidthF
                End If

                Dim ColIndex As Integer = RepColumns(k).GridIndex
                If InnerGrid.Columns(ColIndex).HasTotalSummaries Then
                    For Each TotSumm In InnerGrid.Columns(ColIndex).TotalSummaries
                        If TotSumm.Item.SummaryType = SummaryItemType.Custom Then
                            If Not RepCell.Text = "" Then
                                RepCell.Text = RepCell.Text & vbNewLine
                            End If
                            If Not TotSumm.Column.FieldName = RepColumns(k).FieldName Then
                                RepCell.Text = RepCell.Text & TotSumm.Column.HeaderCaption.ToString & ":"
                            End If
                            Dim cs = TotSumm.Value
                            If Not IsNothing(cs) Then
                                If Not IsNothing(TotSumm.Column.EditSettings) AndAlso Not TotSumm.Column.EditSettings.DisplayFormat = "" Then
                                    RepCell.Text = RepCell.Text & String.Format(TotSumm.Column.EditSettings.DisplayFormat, cs)
                                Else
                                    RepCell.Text = RepCell.Text & cs.ToString
                                End If
                                RepCell.TextAlignment = RepColumns(k).ContentAlignment
                            End If
                        End If
                    Next
                Else
                    If k = 0 Then
                        RepCell.Text = My.Resources.Total
                    Else
                        RepCell.Text = ""
                    End If

                End If
                RepRow.Cells.Add(RepCell)
            Next
            RepTable.Rows.Add(RepRow)
        End If
        ' The totals table goes into a final detail band of its own. If no totals row applies, the
        ' band holds an empty table.
        RepTable.EndInit()
        containerM = New DetailReportBand
        containerB = New DetailBand
        containerM.Bands.Add(containerB)
        containerB.Controls.Add(RepTable)
        containerB.HeightF = RepTable.HeightF
        xrep.Bands.Add(containerM)

        ' Page footer: cleared and set to zero height, then made 29 high when the date or page
        ' numbers are printed.
        Dim PageNumber As New XRPageInfo
        Dim PageFooter As New XRPageInfo
        Me.xrep.RepPageFooter.Controls.Clear()
        Me.xrep.RepPageFooter.Height = 0
        PageFooter.Size = New Size(313, 23)
        If printparam.PrintDate Then
            Me.xrep.RepPageFooter.Controls.AddRange(New XRPageInfo() {PageFooter})
            PageFooter.Font = tableFont
            PageFooter.Name = "xrPageInfo1"
            PageFooter.Padding = New PaddingInfo(2, 2, 0, 0, 100.0!)
            PageFooter.PageInfo = DevExpress.XtraPrinting.PageInfo.DateTime
            PageFooter.TextAlignment = TextAlignment.BottomLeft
            Me.xrep.RepPageFooter.Height = 29
        End If
        Me.xrep.RepPageFooter.Name = "PageFooter"

        ' The page number shows the current and total pages at the right. It starts where the
        ' 313-wide date control ends, whether or not the date was added.
        If printparam.PrintPageNumbers Then
            Me.xrep.RepPageFooter.Controls.AddRange(New XRPageInfo() {PageNumber})
            PageNumber.Font = tableFont

            PageNumber.Format = "{0} / {1} "
            PageNumber.Name = "xrPageInfo2"

            PageNumber.TextAlignment = TextAlignment.BottomRight
            PageNumber.LeftF = PageFooter.WidthF
            PageNumber.WidthF = PageWidth - PageFooter.WidthF
            Me.xrep.RepPageFooter.Height = 29
        End If

        ' Изменяем имя отчета
        If ExportName <> "" Then
            xrep.Name = ExportName
        End If

        ' The document is generated before the preview form receives its printing system, so a
        ' caller passing ShowReport False still gets a built document.
        xrep.CreateDocument()
        If ShowReport Then
            xViewForm.PrintingSystem = xrep.PrintingSystem
            xViewForm.Show()

        End If

        Return xrep

    End Function


    ''' <summary>
    ''' Checks the first visible column other than Selected. It returns True when that column has
    ''' any total summary that isn't Custom. An empty view, or one showing only Selected, gives
    ''' False.
    ''' </summary>
    Private Function FirstColumnSummaryExist(xView As IPanelView) As Boolean
        Dim res As Boolean

        If xView.GetVisibleColumns.Count = 0 Then
            res = False
        ElseIf xView.GetVisibleColumns.Count = 1 AndAlso xView.GetVisibleColumns(0).Name = "Selected" Then
            res = False
        Else
            Dim c As GridColumn

            If xView.GetVisibleColumns(0).Name = "Selected" Then
                c = DirectCast(xView.GetVisibleColumns(1), DevExpress.Xpf.Grid.GridColumn)
            Else
                c = DirectCast(xView.GetVisibleColumns(0), DevExpress.Xpf.Grid.GridColumn)
            End If
            If Not IsNothing(c.TotalSummaries) AndAlso c.TotalSummaries.Count > 0 Then
                For Each d In c.TotalSummaries
                    If Not d.Item.SummaryType = SummaryItemType.Custom Then
                        Return True
                    End If
                Next
            End If
            res = False
        End If

        Return res
    End Function

    ''' <summary>
    ''' BeforePrint handler that replaces the cell text with the localized yes word when it is
    ''' exactly True, and with no for anything else, including empty text.
    ''' </summary>
    Private Sub BooleantoString(sender As Object, e As Drawing.Printing.PrintEventArgs)
        Dim cell = CType(sender, XRTableCell)
        If cell.Text = "True" Then
            cell.Text = My.Resources.Yes
        Else
            cell.Text = My.Resources.No
        End If
    End Sub

    ''' <summary>
    ''' Schema for a data run: one column per report column, named by its field. It is typed Decimal
    ''' for unbound decimal columns, and otherwise takes the grid field type with Nullable
    ''' unwrapped. Level (PaddingInfo) and Font follow. GetTableRow must produce values in exactly
    ''' this order, and DataTable.Columns.Add throws if two report columns share a field name.
    ''' </summary>
    Private Function CreateDataTable(RepColumns As List(Of AsTableReportColumn), dvp As DataViewPanel) As DataTable
        Dim dtTable = New DataTable
        For i As Integer = 0 To RepColumns.Count() - 1
            If dvp.InnerGrid.Columns(RepColumns(i).GridIndex).UnboundType = UnboundColumnType.Decimal Then
                dtTable.Columns.Add(RepColumns(i).FieldName, GetType(Decimal))
            ElseIf IsNothing(Nullable.GetUnderlyingType(dvp.InnerGrid.Columns(RepColumns(i).GridIndex).FieldType)) Then
                dtTable.Columns.Add(RepColumns(i).FieldName, dvp.InnerGrid.Columns(RepColumns(i).GridIndex).FieldType)
            Else
                dtTable.Columns.Add(RepColumns(i).FieldName, Nullable.GetUnderlyingType(dvp.InnerGrid.Columns(RepColumns(i).GridIndex).FieldType))
            End If
        Next
        dtTable.Columns.Add("Level", GetType(DevExpress.XtraPrinting.PaddingInfo))
        dtTable.Columns.Add("Font", GetType(Font))
        Return dtTable
    End Function

    ''' <summary>
    ''' Builds one DataTable row for a data row. Unbound decimal columns are read through
    ''' IDynamicValue when the row object supports it, and through GetCellValue otherwise, like
    ''' every other column. Example with three report columns: indices 0 to 2 hold the values, 3 the
    ''' indent padding and 4 the font.
    ''' </summary>
    Private Function GetTableRow(rowhandle As Integer, RepColumns As List(Of AsTableReportColumn), dvp As DataViewPanel, FontFamilyName As String, fSize As Single) As Object()
        Dim vrow = dvp.InnerGrid.GetRow(rowhandle)
        Dim toReturn As Object()
        Dim EvPropBindCount As Integer = 0
        ReDim toReturn(0)

        Dim view = TryCast(dvp.InnerGrid.View, TreeListView)
        ' Tree handling applies only when the grid's current view is the panel's xTreeView.
        Dim IsTree As Boolean = Not IsNothing(view) AndAlso view Is dvp.xTreeView
        Dim tfstyle = New FontStyle()
        Dim g As Font
        For i As Integer = 0 To RepColumns.Count() - 1
            ' The array grows by one slot per column, so each write below stays in range.
            If EvPropBindCount > 0 Then
                ReDim Preserve toReturn(EvPropBindCount)
            End If
            If dvp.InnerGrid.Columns(RepColumns(i).GridIndex).UnboundType = UnboundColumnType.Decimal Then
                Dim ids = TryCast(vrow, IDynamicValue)
                If Not IsNothing(ids) Then
                    toReturn(EvPropBindCount) = ids.GetDynamicValue(RepColumns(i).FieldName)
                Else
                    toReturn(EvPropBindCount) = dvp.InnerGrid.GetCellValue(rowhandle, dvp.InnerGrid.Columns(RepColumns(i).GridIndex))
                End If

            Else
                toReturn(EvPropBindCount) = dvp.InnerGrid.GetCellValue(rowhandle, dvp.InnerGrid.Columns(RepColumns(i).GridIndex))
            End If
            EvPropBindCount += 1
        Next
        ReDim Preserve toReturn(EvPropBindCount)
        ' Tree nodes are indented 10 units per level; flat rows get zero padding.
        If IsTree Then
            toReturn(EvPropBindCount) = New PaddingInfo(dvp.xTreeView.GetNodeByRowHandle(rowhandle).Level * 10, 0, 0, 0)
        Else
            toReturn(EvPropBindCount) = New PaddingInfo(0)
        End If
        ReDim Preserve toReturn(EvPropBindCount + 1)
        ' Parent nodes (IsLeaf false) print bold, while leaves and flat rows print regular, all at
        ' fSize.
        If IsTree Then
            If Not CBool(dvp.InnerGrid.GetCellValue(rowhandle, "IsLeaf")) Then
                tfstyle = FontStyle.Bold
                g = New Font(FontFamilyName, fSize, tfstyle)
            Else
                tfstyle = FontStyle.Regular
                g = New Font(FontFamilyName, fSize, tfstyle)
            End If
            toReturn(EvPropBindCount + 1) = g
        Else
            tfstyle = FontStyle.Regular
            g = New Font(FontFamilyName, fSize, tfstyle)
            toReturn(EvPropBindCount + 1) = g
        End If


        Return toReturn
    End Function


End Class
