' Turns the rows, captions, selection and page breaks held by an AsReportViewer into a printable
' ReportGrid, then optionally shows it in a print preview window. CreateReport reads layout
' options from a PrintInfo looked up by the report name. It builds a centred title table and
' splits the header, body and footer rows into chunks wrapped in outer tables inside detail report
' bands, with page breaks between chunks where asked. It finishes with date and page-number
' footers. The ReportGrid held in a field is replaced on each call, and the two width properties
' measure whichever instance is current.
Imports DevExpress.XtraPrinting
Public Class AsReportPrintPreview
    ''' <summary>
    ''' Source of every row, caption, title, selection and page-break entry that CreateReport reads;
    ''' it is set only by the constructor.
    ''' </summary>
    Private Property MyReport As AsReportViewer
    ''' <summary>
    ''' Report under construction; CreateReport replaces it, and PortraitWidth and LandscapeWidth
    ''' measure the current instance, so before the first CreateReport they see the one made in the
    ''' constructor.
    ''' </summary>
    Dim xrep As New ReportGrid
    ''' <summary>
    ''' Stores the source viewer and starts with a blank ReportGrid so the width properties have
    ''' something to measure before any report is built.
    ''' </summary>
    Public Sub New(SourceReport As AsReportViewer)
        xrep = New ReportGrid
        MyReport = SourceReport
    End Sub
    ''' <summary>
    ''' Builds and returns the report; ShowReport opens it in a preview form, IsPreview selects A4
    ''' page layout rather than one wide custom page, and ShowDocumentMap controls the bookmarks.
    ''' Cell tables are nested: rows go into XrColTable, each finished XrColTable is wrapped in one
    ''' cell of a row of the outer XrTable1, and XrTable1 is placed into a DetailBand.
    ''' </summary>
    Public Function CreateReport(ShowReport As Boolean, Optional IsPreview As Boolean = True, Optional ShowDocumentMap As Boolean = True) As ReportGrid
        Dim XrTable1 As New DevExpress.XtraReports.UI.XRTable
        Dim XrColTable As New DevExpress.XtraReports.UI.XRTable
        Dim GridWidth As Single
        Dim ColumnWidth As Single
        Dim XrTableCell1 As DevExpress.XtraReports.UI.XRTableCell
        Dim rptv As New DevExpress.XtraPrinting.Preview.PrintPreviewFormEx
        rptv.Text = Settings.HostingEnvironment.BOS.CoreParams.CompanyName & " " & MyReport.Caption.ToString
        Dim fitpagewidth As Boolean
        Dim ScaleFactor As Double
        ' A fresh ReportGrid on each call, so repeated calls never add bands to an earlier report.
        xrep = New ReportGrid
        ' Margins, orientation, header mode, line drawing, fit-to-page, page-break and footer
        ' options all come from this per-report PrintInfo.
        Dim pi As New PrintInfo(MyReport.ReportName)
        Dim SourceBand As DevExpress.XtraReports.UI.DetailReportBand

        xrep.PaperKind = System.Drawing.Printing.PaperKind.A4

        ' PrintInfo margins are multiplied by 100 before they are applied to the report margins
        ' and margin band heights.
        xrep.Margins.Left = pi.MarginLeft * 100
        xrep.Margins.Right = pi.MarginRight * 100
        xrep.TopMargin.HeightF = CInt(pi.MarginTop * 100)
        xrep.BottomMargin.HeightF = CInt(pi.MarginBottom * 100)
        xrep.PaperKind = System.Drawing.Printing.PaperKind.A4

        Dim rptFontSize As Double = 8
        Dim bs As Boolean = pi.ShowLines
        ' Only the exact string "Landscape" turns the page sideways; any other value gives
        ' portrait.
        If pi.PaperOrientation = "Landscape" Then
            xrep.Landscape = True
        Else
            xrep.Landscape = False
        End If

        ' Outside preview the page becomes a custom size 20000 tall. The 10000 width set here only
        ' reaches the title table, because GridWidth is recalculated from the page and margins
        ' after the header is built.
        If IsPreview Then
            GridWidth = xrep.PageWidth - xrep.Margins.Left - xrep.Margins.Right
        Else
            xrep.PaperKind = System.Drawing.Printing.PaperKind.Custom
            xrep.PageHeight = 20000
            GridWidth = 10000
        End If

        Dim xrHead As New DevExpress.XtraReports.UI.XRTable
        xrHead.Padding = New PaddingInfo(3, 3, 1, 1)
        xrHead.BeginInit()

        xrHead.WidthF = GridWidth
        ' The report title is split on CRLF, and each line becomes one centred row of the title
        ' table.
        Dim HeaderRows() = Split(MyReport.ReportTitle, vbCrLf)
        Dim cf As System.Drawing.Font
        Dim Style As System.Drawing.FontStyle = System.Drawing.FontStyle.Bold
        Dim PrintHeader As Boolean
        ' Font family and base size are taken from the main window, so printed fonts follow the
        ' on-screen font and cell sizes can be measured against the window size.
        Dim fontFamilyName As String = Application.Current.MainWindow.FontFamily.Source
        Dim bb As Double = Application.Current.MainWindow.FontSize
        Dim TitleFontSize As Integer = 11
        Dim HeaderMode As String = pi.PrintHeader
        ' "Always" prints the title; "PrintIfOpen" prints it only while the viewer's details panel
        ' is visible; any other value leaves the report header empty.
        If HeaderMode = "Always" OrElse (HeaderMode = "PrintIfOpen" AndAlso MyReport.DetailsPanel.IsVisible) Then
            PrintHeader = True
        Else
            PrintHeader = False
        End If
        If PrintHeader Then
            For n = 0 To UBound(HeaderRows)
                Dim xtr As New DevExpress.XtraReports.UI.XRTableRow
                Dim sn = HeaderRows(n).ToString
                Dim xtc As New DevExpress.XtraReports.UI.XRTableCell
                xtc.Text = sn
                Style = System.Drawing.FontStyle.Bold
                ' First title line is bold 11 point, the rest bold 8 point, and the second line
                ' gets extra top padding to separate it from the title.
                If n = 0 Then
                    cf = New System.Drawing.Font(fontFamilyName, TitleFontSize, Style)
                Else
                    cf = New System.Drawing.Font(fontFamilyName, 8, Style)
                End If
                If n = 1 Then
                    xtc.Padding = New PaddingInfo(3, 3, 5, 1)
                End If
                xtc.TextAlignment = System.Drawing.StringAlignment.Center
                xtc.Font = cf
                xtr.Cells.Add(xtc)
                xrHead.Rows.Add(xtr)
                If n = 0 AndAlso Not PrintHeader Then Exit For
            Next
            xrHead.EndInit()

            xrep.ReportHeader.Controls.AddRange(New DevExpress.XtraReports.UI.XRControl() {xrHead})
        End If
        ' The report bookmark becomes the root of the document map, with chunk bookmarks set below
        ' it.
        If ShowDocumentMap Then
            xrep.Bookmark = MyReport.Caption
        End If
        ' Printable width from the current paper, orientation and margins; it drives the table
        ' width, the selection label and the footer layout.
        GridWidth = xrep.PageWidth - xrep.Margins.Left - xrep.Margins.Right


        ' A first empty DetailReportBand is added at once, because the page-break flush puts
        ' tables into its first detail band.
        SourceBand = New DevExpress.XtraReports.UI.DetailReportBand
        xrep.Bands.Add(SourceBand)

        ' Fitting to page is honoured only in preview; the wide export page always keeps the
        ' viewer's own widths.
        If IsPreview Then
            fitpagewidth = pi.FitToPage
        Else
            fitpagewidth = False
        End If


        ' A zero, negative or NaN width from the viewer falls back to the printable width.
        Dim PageWidth As Double = MyReport.Pagewidth
        If PageWidth <= 0 OrElse Double.IsNaN(PageWidth) Then
            PageWidth = GridWidth
        End If
        ' The computed ratio only chooses between two fixed factors. With GridWidth 700 and
        ' PageWidth 1000 the ratio is 0.7, giving 0.75; with PageWidth 500 it is 1.4, giving 0.9.
        ' Without fitting, preview uses 0.9 and export uses 1.
        If Not IsPreview Then
            ScaleFactor = 1
        Else
            If fitpagewidth Then
                ScaleFactor = GridWidth / CSng(PageWidth)
                If ScaleFactor >= 1 Then
                    ScaleFactor = 0.9 ' preview 
                Else
                    ScaleFactor = 0.75 ' preview 
                End If
            Else
                ScaleFactor = 0.9 ' preview 
            End If
        End If
        ' A report wider than the page, in fit mode, is clamped to the page width, and its cells
        ' later share it by weight. Otherwise the table takes the scaled viewer width: in the
        ' PageWidth 500 case above that is 500 × 0.9 = 450.
        If PageWidth > GridWidth AndAlso fitpagewidth Then
            XrTable1.WidthF = GridWidth
            ColumnWidth = GridWidth
        Else
            XrTable1.WidthF = PageWidth * ScaleFactor
            ColumnWidth = XrTable1.WidthF
        End If
        XrTable1.Padding = New PaddingInfo(3, 3, 1, 1)
        ' Maps a body row index to a bookmark caption; a key n means the chunk ends after row n.
        Dim PageBreakBefore As New Dictionary(Of Integer, String)
        XrTable1.BeginInit()

        ' Set when only part of the body is printed, so a notice label is placed in the page
        ' header.
        Dim AddRemainingRows As Boolean = False
        Dim DataRow As List(Of AsRepRow)

        ' Holds the rows of the current chunk until a page break or the end of the data.
        XrColTable = New DevExpress.XtraReports.UI.XRTable
        XrColTable.WidthF = XrTable1.WidthF
        XrColTable.BeginInit()
        ' Pass 0 takes header rows, pass 1 body rows and pass 2 footer rows; they all go into the
        ' same running chunk, so the header joins the first chunk and the footer joins the last.
        For i = 0 To 2
            If i = 0 Then
                DataRow = MyReport.HeaderRows
            ElseIf i = 1 Then

                ' A partial selection is printed in the order of the selection's keys. Each page
                ' break on a selected row is moved to that row's new position, with an empty
                ' caption, so no bookmarks are created for a selection.
                If MyReport.SelectedRows.Count > 0 AndAlso MyReport.SelectedRows.Count < MyReport.RepRows.Count Then
                    DataRow = New List(Of AsRepRow)
                    For Each n In MyReport.SelectedRows.Keys
                        DataRow.Add(MyReport.RepRows(n))

                        If MyReport.PageBreaks.ContainsKey(n) Then
                            PageBreakBefore.Add(DataRow.Count - 1, "")
                        End If
                    Next
                    AddRemainingRows = True
                Else
                    ' A full print, or an empty selection, uses all rows, and the viewer's own
                    ' page-break dictionary is used directly as the lookup.
                    DataRow = MyReport.RepRows
                    PageBreakBefore = MyReport.PageBreaks
                End If

            Else
                DataRow = MyReport.FooterRows
            End If

            ' A missing header or footer list is skipped.
            If Not IsNothing(DataRow) Then
                For n = 0 To DataRow.Count - 1
                    Dim xtr1 As New DevExpress.XtraReports.UI.XRTableRow
                    ' Outer row that will hold this chunk's cell if row n ends a chunk.
                    xtr1.WidthF = XrTable1.WidthF
                    Dim rp = DataRow(n)
                    Dim xtr As New DevExpress.XtraReports.UI.XRTableRow
                    xtr.WidthF = XrTable1.WidthF
                    For m = 0 To rp.RowCells.Count - 1
                        Dim xtc As New DevExpress.XtraReports.UI.XRTableCell

                        xtc.Text = rp.RowCells(m).ValueToString
                        ' An explicit Excel format from the cell wins; otherwise one is derived
                        ' from the column style.
                        If rp.RowCells(m).XlsxFormatString <> "" Then
                            xtc.XlsxFormatString = rp.RowCells(m).XlsxFormatString
                        Else
                            Select Case rp.RowCells(m).ValueStyle
                                Case AsRepColStyle.TextStyle
                                    ' Text starting with "0" gets an all-zero mask of the trimmed
                                    ' length, so "00123" becomes "00000" and its leading zeros
                                    ' survive export; other text is forced to text format "@".
                                    If Left(xtc.Text, 1) = "0" Then
                                        xtc.XlsxFormatString = StrDup(Len(Trim(xtc.Text)), "0")
                                    Else
                                        xtc.XlsxFormatString = "@"
                                    End If
                                Case AsRepColStyle.NumericStyle, AsRepColStyle.CurrencyStyle
                                    xtc.XlsxFormatString = GetExcelCurrencyFormat(xtc.Text)
                                ' A 10-character date such as 31/12/2024 gets a four-digit year
                                ' mask; any other length gets a two-digit year.
                                Case AsRepColStyle.DateStyle
                                    If Len(xtc.Text) = 10 Then
                                        xtc.XlsxFormatString = "dd/mm/yyyy"
                                    Else
                                        xtc.XlsxFormatString = "dd/mm/yy"
                                    End If
                                Case Else
                                    xtc.XlsxFormatString = "General"
                            End Select
                        End If

                        ' Builds the font style from the WPF weight and style, where bold and
                        ' italic can combine.
                        Style = 0
                        If rp.RowCells(m).FontWeight = FontWeights.Bold Then Style = System.Drawing.FontStyle.Bold
                        If rp.RowCells(m).FontStyle = FontStyles.Italic Then Style = Style Or System.Drawing.FontStyle.Italic
                        Dim fsize As Double
                        ' Sizes at or above the window size are rebased onto 8 point while keeping
                        ' the difference: with a window size of 12, a 14 becomes 10. Smaller sizes
                        ' are used unchanged, so a 10 stays 10.
                        If rp.RowCells(m).FontSize >= bb Then
                            fsize = rptFontSize + (rp.RowCells(m).FontSize - bb)
                        Else
                            fsize = rp.RowCells(m).FontSize
                        End If
                        ' Export output never goes below 9 point.
                        If Not IsPreview Then
                            If fsize < 9 Then fsize = 9
                        End If
                        cf = New System.Drawing.Font(fontFamilyName, CSng(fsize), Style)

                        xtc.Font = cf
                        xtc.Padding = New PaddingInfo(3, 3, 1, 1)
                        ' Without fitting, cells get absolute widths scaled like the table. With
                        ' fitting, the viewer widths become relative weights that share the table
                        ' width.
                        If Not fitpagewidth Then
                            xtc.WidthF = rp.RowCells(m).WidthD * ScaleFactor
                        Else
                            xtc.Weight = CSng(rp.RowCells(m).WidthD)
                        End If
                        ' Caption rows are light blue. With lines on, each cell omits its right
                        ' border except the last, so neighbouring cells do not draw a double line;
                        ' with lines off, white borders blend into the background.
                        If rp.IsTableCaption Then
                            If bs Then
                                xtc.BackColor = System.Drawing.Color.LightBlue
                                If m = rp.RowCells.Count - 1 Then
                                    xtc.Borders = DevExpress.XtraPrinting.BorderSide.All
                                Else
                                    xtc.Borders = DevExpress.XtraPrinting.BorderSide.Left Or DevExpress.XtraPrinting.BorderSide.Top Or DevExpress.XtraPrinting.BorderSide.Bottom
                                End If
                                xtc.BorderColor = System.Drawing.Color.LightSteelBlue
                            Else
                                xtc.BackColor = System.Drawing.Color.LightBlue
                                xtc.Borders = DevExpress.XtraPrinting.BorderSide.All
                                xtc.BorderColor = System.Drawing.Color.White
                            End If
                        Else
                            ' With lines on, a row that starts a chunk, either the first row of
                            ' its list or the row after a page-break key, also gets a top border,
                            ' because the row above it is in a different table.
                            If bs Then
                                If n = 0 OrElse PageBreakBefore.ContainsKey(n - 1) Then
                                    xtc.Borders = DevExpress.XtraPrinting.BorderSide.Top Or DevExpress.XtraPrinting.BorderSide.Left Or DevExpress.XtraPrinting.BorderSide.Bottom
                                    If m = rp.RowCells.Count - 1 Then
                                        xtc.Borders = DevExpress.XtraPrinting.BorderSide.All
                                    End If
                                Else
                                    If m = rp.RowCells.Count - 1 Then
                                        xtc.Borders = DevExpress.XtraPrinting.BorderSide.Left Or DevExpress.XtraPrinting.BorderSide.Right Or DevExpress.XtraPrinting.BorderSide.Bottom
                                    Else
                                        xtc.Borders = DevExpress.XtraPrinting.BorderSide.Left Or DevExpress.XtraPrinting.BorderSide.Bottom
                                    End If
                                End If
                                xtc.BorderColor = System.Drawing.Color.LightSteelBlue
                            ElseIf Not IsNothing(rp.RowCells(m).Borders) AndAlso rp.RowCells(m).Borders.Count > 0 Then
                                If rp.RowCells(m).Borders.Contains(BorderType.AllBorders) Then
                                    xtc.Borders = DevExpress.XtraPrinting.BorderSide.All
                                Else

                                    If rp.RowCells(m).Borders.Contains(BorderType.LeftBorder) Then
                                        xtc.Borders = xtc.Borders Or DevExpress.XtraPrinting.BorderSide.Left
                                    End If
                                    If rp.RowCells(m).Borders.Contains(BorderType.RightBorder) Then
                                        xtc.Borders = xtc.Borders Or DevExpress.XtraPrinting.BorderSide.Right
                                    End If
                                    If rp.RowCells(m).Borders.Contains(BorderType.TopBorder) Then
                                        xtc.Borders = xtc.Borders Or DevExpress.XtraPrinting.BorderSide.Top
                                    End If
                                    If rp.RowCells(m).Borders.Contains(BorderType.BottomBorder) Then
                                        xtc.Borders = xtc.Borders Or DevExpress.XtraPrinting.BorderSide.Bottom
                                    End If
                                End If
                                xtc.BorderColor = System.Drawing.Color.Black
                            Else
                                ' With no border list, white borders on every side keep the cell
                                ' spacing the same without showing a line.
                                xtc.BorderColor = System.Drawing.Color.White
                                xtc.Borders = DevExpress.XtraPrinting.BorderSide.All
                            End If
                        End If
                        xtc.BorderWidth = 1
                        ' WPF alignment maps to top-aligned DevExpress alignment, and unknown
                        ' values fall back to left.
                        Select Case rp.RowCells(m).Alignment
                            Case System.Windows.TextAlignment.Center
                                xtc.TextAlignment = DevExpress.XtraPrinting.TextAlignment.TopCenter
                            Case System.Windows.TextAlignment.Left
                                xtc.TextAlignment = DevExpress.XtraPrinting.TextAlignment.TopLeft
                            Case System.Windows.TextAlignment.Right
                                xtc.TextAlignment = DevExpress.XtraPrinting.TextAlignment.TopRight
                            Case Else
                                xtc.TextAlignment = DevExpress.XtraPrinting.TextAlignment.TopLeft
                        End Select
                        ' Non-caption cells take the viewer's background colour; caption cells
                        ' keep the light blue set above.
                        Dim bk = rp.RowCells(m).BackGround
                        If Not rp.IsTableCaption Then
                            xtc.BackColor = System.Drawing.Color.FromArgb(bk.A, bk.R, bk.G, bk.B)
                        End If
                        xtr.Cells.Add(xtc)
                    Next
                    ' Row n is added to the chunk before the break test, so a break at key n comes
                    ' after row n.
                    XrColTable.Rows.Add(xtr)
                    rp = Nothing
                    ' Breaks only apply to body rows, and only when row n has an entry in the
                    ' page-break lookup.
                    If PageBreakBefore.ContainsKey(n) And i = 1 Then
                        Dim bmn = PageBreakBefore(n)
                        ' With real page breaks off, the break is shown as a row with a dotted top
                        ' line. Its cells copy the widths or weights of the last row, so the line
                        ' spans the same columns.
                        If Not pi.EnablePageBreaks Then
                            xtr = New DevExpress.XtraReports.UI.XRTableRow

                            xtr.WidthF = XrColTable.WidthF
                            xtr.Borders = DevExpress.XtraPrinting.BorderSide.Top
                            xtr.BorderColor = System.Drawing.Color.Black
                            xtr.BorderDashStyle = DevExpress.XtraPrinting.BorderDashStyle.Dot
                            Dim lrRow = XrColTable.Rows.LastRow
                            For zr = 0 To lrRow.Cells.Count - 1
                                Dim xtc As New DevExpress.XtraReports.UI.XRTableCell
                                xtc.Padding = New PaddingInfo(0, 0, 10, 10)
                                xtc.HeightF = 20
                                If Not fitpagewidth Then
                                    xtc.WidthF = lrRow.Cells(zr).WidthF
                                Else
                                    xtc.Weight = lrRow.Cells(zr).Weight
                                End If
                                ' The placeholder "#" is given the row's back colour as its text
                                ' colour.
                                xtc.Text = "#"
                                xtc.ForeColor = xtr.BackColor
                                xtr.Cells.Add(xtc)
                            Next

                            XrColTable.Rows.Add(xtr)
                        End If

                        ' The chunk is complete here and will not change before it is wrapped.
                        XrColTable.EndInit()

                        ' The outer table is moved into the band, followed by a page break just
                        ' below it, when real page breaks are on or the chunk has grown past 30
                        ' rows. The current chunk is not yet in that table, so it opens the next
                        ' outer table.
                        If XrColTable.Rows.Count > 30 OrElse pi.EnablePageBreaks Then
                            XrTable1.EndInit()

                            ' Creates the detail band on first use, so every later flush into this
                            ' report band goes to the same DetailBand.
                            If SourceBand.Bands.Count = 0 Then
                                SourceBand.Bands.Add(New DevExpress.XtraReports.UI.DetailBand)
                            End If
                            Dim dbnd As DevExpress.XtraReports.UI.XRControl = SourceBand.Bands(0)
                            dbnd.Controls.Add(XrTable1)
                            ' Placed one unit below the flushed table so the new page starts after
                            ' it.
                            Dim pb As New DevExpress.XtraReports.UI.XRPageBreak
                            pb.TopF = XrTable1.BottomF + 1
                            dbnd.Controls.Add(pb)
                            XrTable1 = New DevExpress.XtraReports.UI.XRTable
                            XrTable1.WidthF = ColumnWidth
                            XrTable1.BeginInit()
                        End If
                        ' A new report band is opened after every break. The final flush sees that
                        ' it has no bands and puts the last table there.
                        SourceBand = New DevExpress.XtraReports.UI.DetailReportBand
                        xrep.Bands.Add(SourceBand)
                        XrTableCell1 = New DevExpress.XtraReports.UI.XRTableCell
                        XrTableCell1.WidthF = XrTable1.WidthF
                        ' A non-empty caption from the page-break lookup bookmarks the cell that
                        ' holds this chunk, giving one document-map entry per section.
                        If bmn <> "" AndAlso XrColTable.Rows.Count > 0 Then
                            If ShowDocumentMap Then
                                XrTableCell1.Bookmark = bmn
                            End If
                        End If

                        XrTableCell1.Controls.Add(XrColTable)
                        xtr1.Cells.Add(XrTableCell1)
                        XrTable1.Rows.Add(xtr1)
                        ' Starts the next chunk at the outer table's width.
                        XrColTable = New DevExpress.XtraReports.UI.XRTable
                        XrColTable.WidthF = XrTable1.WidthF
                        XrColTable.BeginInit()
                    End If
                Next

            End If
        Next
        ' Wraps whatever rows are left, even an empty chunk if earlier chunks were already
        ' wrapped, so the last outer table is never lost.
        If XrTable1.Rows.Count > 0 OrElse XrColTable.Rows.Count > 0 Then
            XrColTable.EndInit()
            Dim xtr1 As New DevExpress.XtraReports.UI.XRTableRow
            XrTableCell1 = New DevExpress.XtraReports.UI.XRTableCell
            XrTableCell1.WidthF = XrTable1.WidthF
            XrTableCell1.Controls.Add(XrColTable)
            xtr1.Cells.Add(XrTableCell1)
            XrTable1.Rows.Add(xtr1)
            XrTable1.EndInit()
            Dim db As New DevExpress.XtraReports.UI.DetailBand
            ' Reuses the current report band only while it has no detail band; otherwise a new one
            ' is made so earlier flushed tables are not overwritten.
            If SourceBand.Bands.Count > 0 Then
                SourceBand = New DevExpress.XtraReports.UI.DetailReportBand
            End If
            SourceBand.Bands.Add(db)
            db.Controls.Add(XrTable1)
            xrep.Bands.Add(SourceBand)
        End If
        ' Replaces the page header content with a notice that only the selected rows are printed,
        ' spanning the printable width.
        If AddRemainingRows Then
            Dim x0 As New DevExpress.XtraReports.UI.XRLabel
            x0.Text = Resources.PrintSelectedRows
            x0.Size = New System.Drawing.Size(GridWidth, 23)
            xrep.PageHeader.Controls.Clear()
            xrep.PageHeader.Controls.Add(x0)
            x0.TextAlignment = DevExpress.XtraPrinting.TextAlignment.TopLeft
        End If

        ' xrp0 shows page numbers and xrp2 shows the date and time; the date box width is fixed so
        ' the page-number box can be placed after it.
        Dim xrp0 = New DevExpress.XtraReports.UI.XRPageInfo
        Dim xrp2 = New DevExpress.XtraReports.UI.XRPageInfo
        xrep.PageFooter.Controls.Clear()
        ' Sized even when the date is not printed, because the page-number box takes its left edge
        ' and width from it.
        xrp2.Size = New System.Drawing.Size(313, 23)
        If pi.PrintDate Then
            xrep.PageFooter.Controls.AddRange(New DevExpress.XtraReports.UI.XRPageInfo() {xrp2})
            xrp2.Name = "xrPageInfo1"
            xrp2.Padding = New PaddingInfo(2, 2, 0, 0, 100)
            xrp2.PageInfo = DevExpress.XtraPrinting.PageInfo.DateTime
            xrp2.TextAlignment = DevExpress.XtraPrinting.TextAlignment.BottomLeft
        End If

        xrep.PageFooter.Name = "PageFooter"
        ' "{0} / {1}" shows the current page over the total page count, right-aligned in the width
        ' left beside the date box.
        If pi.PrintPageNumbers Then
            xrep.PageFooter.Controls.AddRange(New DevExpress.XtraReports.UI.XRPageInfo() {xrp0})
            xrp0.Format = "{0} / {1} "
            xrp0.Name = "xrPageInfo2"
            xrp0.TextAlignment = DevExpress.XtraPrinting.TextAlignment.BottomRight
            xrp0.LeftF = xrp2.WidthF
            xrp0.WidthF = GridWidth - xrp2.WidthF

        End If
        ' The footer collapses to zero height when it has nothing to show, so no blank strip is
        ' left at the page bottom.
        If pi.PrintDate OrElse pi.PrintPageNumbers Then
            xrep.PageFooter.Height = 29
        Else
            xrep.PageFooter.Height = 0
        End If

        ' The report name, used when it is exported, is only replaced when the viewer provides
        ' one.
        If MyReport.ExportName <> "" Then xrep.Name = MyReport.ExportName

        If ShowDocumentMap Then
            xrep.Bookmark = MyReport.Caption
        End If

        ' Generates the pages; bookmarks are adjusted only after this, because they exist only
        ' once the document is built.
        xrep.CreateDocument()
        If ShowDocumentMap Then xrep.AdjustBookmarks()

        ' The preview form was titled with the company name and caption at the start; it shows
        ' this report's printing system. The report is returned whether or not it is shown.
        If ShowReport Then
            rptv.PrintingSystem = xrep.PrintingSystem
            rptv.Show()
        End If

        Return xrep

    End Function

    Public Property Landscape As Boolean

    ''' <summary>
    ''' Printable width in portrait: orientation is switched on the current report, measured and
    ''' restored, so the caller sees no change.
    ''' </summary>
    Public ReadOnly Property PortraitWidth As Single
        Get
            Dim def = xrep.Landscape
            xrep.Landscape = False
            Dim a = xrep.PageWidth - xrep.Margins.Left - xrep.Margins.Right
            xrep.Landscape = def
            Return a
        End Get
    End Property

    ''' <summary>
    ''' Same measurement as PortraitWidth but with the page turned landscape, and the orientation is
    ''' restored afterwards.
    ''' </summary>
    Public ReadOnly Property LandscapeWidth As Single
        Get
            Dim def = xrep.Landscape
            xrep.Landscape = True
            Dim a = xrep.PageWidth - xrep.Margins.Left - xrep.Margins.Right
            xrep.Landscape = def
            Return a
        End Get
    End Property
    ''' <summary>
    ''' Chooses an Excel number format from how a value is written. Negatives are shown in red
    ''' parentheses, and positives get a trailing space so they line up with them.
    ''' </summary>
    Private Function GetExcelCurrencyFormat(ByVal sValue As String) As String
        sValue = sValue
        Dim sTmp As String
        Dim iDecimal As Integer
        Dim dPos As Integer
        Dim HasThousandSeparator As Boolean

        ' Decimals are counted as every character after the first ".": "1,234.5" gives 1, and "42"
        ' gives 0.
        dPos = InStr(sValue, ".")
        HasThousandSeparator = (InStr(sValue, ",") > 0)
        ' The decimal count is worked out before the numeric test, but it is only used when the
        ' text is numeric.
        If dPos = 0 Then
            iDecimal = 0
        Else
            iDecimal = Len(Mid(sValue, dPos + 1, Len(sValue)))
        End If

        ' Non-numeric text such as "n/a" gets the General format.
        If Not IsNumeric(sValue) Then
            sTmp = "General"
        Else
            ' A comma anywhere switches to the grouped "#,##0" masks, so "1,234.5" gets
            ' "#,##0.0_);[Red](#,##0.0)", while "42" gets "###0_);[Red](###0)".
            If HasThousandSeparator Then
                Select Case iDecimal
                    Case 0
                        sTmp = "#,##0_);[Red](#,##0)"
                    Case 1
                        sTmp = "#,##0.0_);[Red](#,##0.0)"
                    Case 3
                        sTmp = "#,##0.000_);[Red](#,##0.000)"
                    Case 4
                        sTmp = "#,##0.0000_);[Red](#,##0.0000)"
                    ' Two decimals and any count above four both fall here: "3.14159" has 5
                    ' decimals and gets the two-decimal mask.
                    Case Else
                        sTmp = "#,##0.00_);[Red](#,##0.00)"
                End Select
            Else
                Select Case iDecimal
                    Case 0
                        sTmp = "###0_);[Red](###0)"
                    Case 1
                        sTmp = "###0.0_);[Red](###0.0)"
                    Case 3
                        sTmp = "###0.000_);[Red](###0.000)"
                    Case 4
                        sTmp = "###0.0000_);[Red](###0.0000)"
                    Case Else
                        sTmp = "###0.00_);[Red](###0.00)"
                End Select
            End If
        End If
        Return sTmp
    End Function
End Class
