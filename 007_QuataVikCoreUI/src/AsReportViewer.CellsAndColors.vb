' Turns report row cells into WPF FlowDocument table cells, and lets the user paint cells with a
' chosen colour while keeping a running sum, count and average for each colour. Rows and cells are
' identified by their Name strings: the row index is read from the fourth character of a row's
' name, and the cell number from the second character of a cell's name. Each painted cell is
' recorded as an "R{row}C{cell}" key in ColoredCells. CreateTableCell reads those keys to choose
' between the user colour and the default colour when a page is drawn. SetCellBackground and the
' clearing methods keep ColoredCells, the UserBackGround values in RepRows and the colour totals
' in step. TotalsDct maps each colour to its index in CellsTotals, so every removal from
' CellsTotals must shift the higher indices down by one.
Imports System.Data.SqlClient
Imports System.Linq
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Collections.ObjectModel
Imports DevExpress.Xpf.Core
Imports DevExpress.Spreadsheet
Imports DevExpress.Mvvm.POCO
Imports QuataVik.Core.UI.ModPrint
Imports System.Windows.Media
Imports System.Windows.Markup
Imports System.Windows.Interop
Imports System.ServiceModel
Imports SPDB
Imports System.Windows.Documents
Imports System.Windows
Imports System.Windows.Controls
Imports DevExpress.Xpf.Grid

Partial Public Class AsReportViewer
    Inherits DevExpress.Xpf.Docking.DocumentPanel

    ''' <summary>
    ''' Builds one visual cell for report row rownum. Its name "C" &amp; cellnum is what
    ''' SetCellBackground later parses back into the cell number, so the prefix must stay a single
    ''' character.
    ''' </summary>
    Private Function CreateTableCell(ByVal rownum As Integer, Cell As AsRepRowCell, ByVal cellnum As Integer) As TableCell
        Dim Tcell As New TableCell

        Tcell.Name = "C" & cellnum
        Tcell.ColumnSpan = Cell.ColumnSpan
        ' Rows that are not plain data rows get no visible border. Data rows get thin white left
        ' and right edges, which act as column separators, and the same white is used whichever
        ' EvenOddStyle is set.
        If RepRows(rownum).RowType <> AsRepRowType.Cells Then
            Tcell.BorderThickness = New Thickness(0)
            Tcell.BorderBrush = Brushes.Transparent
        Else
            Tcell.BorderThickness = New Thickness(0.5, 0, 0.5, 0)
            If EvenOddStyle Then
                Tcell.BorderBrush = Brushes.White
            Else
                Tcell.BorderBrush = Brushes.White
            End If
        End If
        Tcell.Background = New SolidColorBrush(Cell.BackGround)
        ' A cell painted earlier keeps its user colour when the page is redrawn, because its
        ' "R{row}C{cell}" key is still in ColoredCells.
        If Not IsNothing(ColoredCells) AndAlso ColoredCells.Contains("R" & rownum & "C" & cellnum) Then
            Tcell.Background = New SolidColorBrush(Cell.UserBackGround)
        End If

        ' A foreground brush is set only when the colour carries a colour context. Otherwise the
        ' cell inherits the document's foreground.
        If Not IsNothing(Cell.ForeGround.ColorContext) Then
            Tcell.Foreground = New SolidColorBrush(Cell.ForeGround)
        End If

        If Not IsNothing(Cell.Borders) Then
            If Cell.Borders.Count > 0 Then
                ' AllBorders takes priority over None, and both take priority over the individual
                ' sides. For example, a list holding AllBorders and LeftBorder draws all four
                ' black edges.
                If Cell.Borders.Contains(BorderType.AllBorders) Then
                    Tcell.BorderThickness = New Thickness(0.5)
                    Tcell.BorderBrush = Brushes.Black
                ElseIf Cell.Borders.Contains(BorderType.None) Then
                    Tcell.BorderThickness = New Thickness(0.5)
                    Tcell.BorderBrush = Brushes.Transparent
                Else
                    Dim NewBrdr As New System.Windows.Controls.Border
                    Dim BrGrThk As Thickness = New Thickness
                    Dim BrThk As Thickness = New Thickness

                    ' Each listed side gets a 0.5 black edge and each unlisted side gets 0. For
                    ' example, {LeftBorder, BottomBorder} gives a thickness of (0.5, 0, 0, 0.5).
                    If Cell.Borders.Contains(BorderType.LeftBorder) Then
                        BrGrThk.Left = 0.5
                        BrThk.Left = -0.5
                    Else
                        BrGrThk.Left = 0
                        BrThk.Left = 0.5
                    End If
                    If Cell.Borders.Contains(BorderType.RightBorder) Then
                        BrGrThk.Right = 0.5
                        BrThk.Right = -0.5
                    Else
                        BrGrThk.Right = 0
                        BrThk.Right = 0.5
                    End If
                    If Cell.Borders.Contains(BorderType.TopBorder) Then
                        BrGrThk.Top = 0.5
                        BrThk.Top = 0
                    Else
                        BrGrThk.Top = 0
                        BrThk.Top = 0
                    End If
                    If Cell.Borders.Contains(BorderType.BottomBorder) Then
                        BrGrThk.Bottom = 0.5
                        BrThk.Bottom = 0
                    Else
                        BrGrThk.Bottom = 0
                        BrThk.Bottom = 0
                    End If
                    Tcell.BorderThickness = BrGrThk
                    Tcell.BorderBrush = Brushes.Black
                End If
            End If
        End If

        ' A checkbox is used only when the text is one of the five boolean spellings. Any other
        ' value in a boolean column falls through to the plain text branch below. The string is
        ' converted with VB rules, so "0" and "False" are unchecked, and "1", "-1" and "True" are
        ' checked.
        If Cell.ValueStyle = AsRepColStyle.BooleanStyle AndAlso (Cell.sValue.ToString = "0" OrElse Cell.sValue.ToString = "1" OrElse Cell.sValue.ToString = "-1" OrElse Cell.sValue.ToString = "True" OrElse Cell.sValue.ToString = "False") Then
            Dim ChB As New DevExpress.Xpf.Editors.CheckEdit
            ChB.IsReadOnly = True
            ChB.IsChecked = CType(Cell.sValue, Boolean)
            ChB.VerticalAlignment = VerticalAlignment.Top
            Tcell.Blocks.Add(New BlockUIContainer(ChB))
        Else
            Dim Newpara As New Paragraph
            ' Caption rows get more vertical padding (3) than data rows (1).
            If RepRows(rownum).IsTableCaption Then
                Newpara.Padding = New System.Windows.Thickness(1, 3, 1, 3)
            Else
                Newpara.Padding = New System.Windows.Thickness(2, 1, 2, 1)
            End If
            Newpara.Name = "Cell" & cellnum
            ' The paragraph repeats the cell's background colour so that its padding area matches
            ' the painted cell.
            If Not IsNothing(ColoredCells) AndAlso ColoredCells.Contains("R" & rownum & "C" & cellnum) Then
                Newpara.Background = New SolidColorBrush(Cell.UserBackGround)
            Else
                Newpara.Background = New SolidColorBrush(Cell.BackGround)
            End If

            If Not IsNothing(Cell.ForeGround.ColorContext) Then
                Newpara.Foreground = New SolidColorBrush(Cell.ForeGround)
            End If
            Newpara.FontSize = Cell.FontSize
            Newpara.FontWeight = Cell.FontWeight
            Newpara.FontStyle = Cell.FontStyle
            Newpara.TextAlignment = Cell.Alignment

            Select Case Cell.ValueStyle
                Case AsRepColStyle.CurrencyStyle
                    ' Numeric currency values are formatted with the cell's length and precision,
                    ' and are always right-aligned. Non-numeric text in a currency column keeps
                    ' the cell's own alignment.
                    If IsNumeric(Cell.sValue) Then
                        Newpara.Inlines.Add(New Run((CDec(Cell.sValue)).CurrencyFormat(Cell.CurrencyLen, Cell.CurrencyPrecision)))
                        Newpara.TextAlignment = TextAlignment.Right
                    Else
                        Newpara.Inlines.Add(New Run(Cell.sValue.ToString()))
                        Newpara.TextAlignment = Cell.Alignment
                    End If
                Case AsRepColStyle.DateStyle
                    ' Only values that VB recognises as dates are reformatted. Anything else is
                    ' shown as its raw text.
                    If IsDate(Cell.sValue) Then
                        Newpara.Inlines.Add(New Run(CDate(Cell.sValue).FormatDDMMYY))
                    Else
                        Newpara.Inlines.Add(New Run(Cell.sValue.ToString()))
                    End If
                Case Else
                    Newpara.Inlines.Add(New Run(Cell.sValue.ToString()))
                    Newpara.TextAlignment = Cell.Alignment
            End Select
            Tcell.Blocks.Add(Newpara)
        End If
        Return Tcell
    End Function

    Private Sub ExecuteCopy(sender As Object, e As RoutedEventArgs)
        CopySelection()
    End Sub

    Private Sub SetActiveRow(sender As Object, e As RoutedEventArgs)
        ' The row index is taken from the fourth character of the row's name onward. The first
        ' three characters are a prefix that must not change.
        Dim rownum As Integer = CType(Mid(CType(sender, TableRow).Name, 4), Integer)
        ActiveRow.ActiveRow = rownum
        scb.Value = rownum
    End Sub
    Private Sub SelectRow(sender As Object, e As RoutedEventArgs)
        ' The row index is taken from the fifth character of this cell's name onward, so this
        ' handler expects a cell with a four-character prefix, not the "C" cells made by
        ' CreateTableCell.
        Dim Cellnum As Integer = CInt(Mid(CType(sender, TableCell).Name, 5))
        ActiveRow.ActiveRow = Cellnum
        ' Clicking toggles selection: a row already in SelectedRows is removed, otherwise it is
        ' added with its HiddenData. SelectedCount is moved by one either way, and FillColor then
        ' repaints the row.
        If SelectedRows.Keys.Contains(ActiveRow.ActiveRow) Then
            SelectedRows.Remove(ActiveRow.ActiveRow)
            ActiveRow.SelectedCount -= 1
        Else
            SelectedRows.Add(ActiveRow.ActiveRow, RepRows(ActiveRow.ActiveRow).HiddenData)
            ActiveRow.SelectedCount += 1
        End If
        FillColor(ActiveRow.ActiveRow, False)
    End Sub
    Public Sub SetSelectedColor()

        Dim TxtSel As TextSelection = scV.Selection
        If Not IsNothing(TxtSel) Then
            ' The end position is stepped back one insertion point so that the last cell really
            ' touched by the selection is used, not the cell that begins just after it.
            If Not IsNothing(scV.Selection.Start.Paragraph) AndAlso
                Not IsNothing(scV.Selection.End.GetNextInsertionPosition(LogicalDirection.Backward).Paragraph) Then
                Dim CellStart As TableCell = CType(scV.Selection.Start.Paragraph.Parent, TableCell)
                Dim CellEnd As TableCell = CType(scV.Selection.End.GetNextInsertionPosition(LogicalDirection.Backward).Paragraph.Parent, TableCell)
                Dim RStart As String = Mid(DirectCast(CellStart.Parent, TableRow).Name, 4)
                Dim REnd As String
                ' Both row names must give numbers. A selection starting or ending outside a
                ' numbered row paints nothing.
                If IsNumeric(RStart) Then
                    REnd = Mid(DirectCast(CellEnd.Parent, TableRow).Name, 4)
                    If IsNumeric(REnd) Then
                        Dim range As List(Of TableCell) = GetSelectedCells(TxtSel, CInt(RStart), CInt(REnd), CellEnd.Name)
                        ' When the selection covers no cell content ends, the active cell is
                        ' painted instead, but only if it has a name to parse.
                        If range.Count = 0 Then
                            If Not IsNothing(TryCast(ActiveCell, TableCell)) Then
                                Dim CC As TableCell = CType(ActiveCell, TableCell)
                                If Not IsNothing(CC.Name) AndAlso CC.Name <> "" Then
                                    range.Add(CType(ActiveCell, TableCell))
                                End If
                            End If
                        End If
                        For Each rr As TableCell In range
                            SetCellBackground(rr)
                        Next
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' A cell counts as selected when the selection contains its ContentEnd. In the last row,
    ''' scanning stops at the cell named LastCellName. If rowStart is greater than RowEnd, no row is
    ''' visited and the list is empty.
    ''' </summary>
    Public Function GetSelectedCells(selection As TextSelection, rowStart As Integer, RowEnd As Integer, LastCellName As String) As List(Of TableCell)
        Dim ReturnValue As New List(Of TableCell)
        For i As Integer = rowStart To RowEnd
            Dim rw As TableRow = CType(GetRowByIndex(i), TableRow)
            If Not IsNothing(rw) Then
                For Each c As TableCell In rw.Cells
                    If selection.Contains(c.ContentEnd) Then
                        ReturnValue.Add(c)
                        If i = RowEnd And c.Name = LastCellName Then
                            Exit For
                        End If
                    End If
                Next
            End If
        Next i
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Paints a cell, or the active cell when none is given, with gUserColor and moves its numeric
    ''' value from its old colour total to the new one. The previous brush must be read before it is
    ''' replaced, because its colour is used to find the total that the value is subtracted from.
    ''' </summary>
    Public Sub SetCellBackground(Optional Cl As TableCell = Nothing)
        If IsNothing(Cl) Then Cl = CType(ActiveCell, TableCell)
        Dim CellColor As Color
        Dim LastColor As SolidColorBrush
        Dim Tcell As TableCell = Cl
        Dim rwNum As Integer = CInt(Mid(CType(Cl.Parent, TableRow).Name, 4))
        Dim cellNum As Integer = CInt(Mid(Cl.Name, 2))
        If Not IsNothing(Tcell) Then
            LastColor = CType(Tcell.Background, SolidColorBrush)
            Tcell.Background = New SolidColorBrush(gUserColor.Color)
            If IsNothing(ColoredCells) Then ColoredCells = New ObservableCollection(Of String)
            If Not ColoredCells.Contains("R" & rwNum & "C" & cellNum) Then ColoredCells.Add("R" & rwNum & "C" & cellNum)

            If Not IsNothing(LastColor) Then CellColor = Color.FromArgb(LastColor.Color.A, LastColor.Color.R, LastColor.Color.G, LastColor.Color.B)

            ' A row index beyond RepRows is still painted on screen, but its UserBackGround is not
            ' stored.
            If rwNum < RepRows.Count Then
                RepRows(rwNum).RowCells(cellNum).UserBackGround = gUserColor.Color
            End If
            '----- Показване на обобщен ред
            Dim ParaValue As String = If(TypeOf Tcell.Blocks(0) Is Paragraph, CType(CType(Tcell.Blocks(0), Paragraph).Inlines(0), Run).Text, "")
            Dim nm As Decimal
            ' Only cells whose first text run parses as a Decimal take part in the totals. Text
            ' and checkbox cells are only recoloured.
            If Decimal.TryParse(ParaValue, nm) Then
                If IsNothing(TotalsDct) Then
                    TotalsDct = New Dictionary(Of Color, Integer)
                    CellsTotals = New List(Of TotalDetails)
                End If
                TotalsGrid.Visibility = Windows.Visibility.Visible
                TotalsPanel.Visibility = Windows.Visibility.Visible
                Dim RwNmbr As Integer
                ' The totals row for a colour is found through TotalsDct. For example, adding 4 to
                ' a row holding Sum 6 and Cnt 2 gives Sum 10, Cnt 3 and Avg 3.3333.
                If TotalsDct.ContainsKey(gUserColor.Color) Then
                    RwNmbr = TotalsDct.Item(gUserColor.Color)
                    With CellsTotals(RwNmbr)
                        .Sum += CDec(ParaValue)
                        .Cnt += 1
                        .Avg = (.Sum / .Cnt).RoundAs(4)
                    End With
                    TotalsGrid.RefreshData()
                Else
                    Dim rwTotals As New TotalDetails
                    With rwTotals
                        .CellColor = gUserColor.Color
                        .Sum = CDec(ParaValue)
                        .Cnt = 1
                        .Avg = .Sum
                    End With
                    CellsTotals.Add(rwTotals)
                    TotalsDct.Add(gUserColor.Color, CellsTotals.Count - 1)
                    TotalsGrid.RefreshData()
                End If
                ' The value is taken back out of the total of the colour the cell had before.
                ' Repainting a cell with the colour it already has adds to that colour's total and
                ' then subtracts from it, so the sum and count stay unchanged.
                If Not IsNothing(CellColor) AndAlso TotalsDct.ContainsKey(CellColor) Then
                    RwNmbr = TotalsDct.Item(CellColor)
                    With CellsTotals(RwNmbr)
                        .Sum -= CDec(ParaValue)
                        .Cnt -= 1
                        ' When a colour's count reaches zero its row is removed from CellsTotals.
                        ' Every dictionary index above the removed one is then lowered by one so
                        ' that each index still points at its own row. For example, removing index
                        ' 1 turns indices {0, 2, 3} into {0, 1, 2}.
                        If .Cnt = 0 Then
                            CellsTotals.RemoveAt(RwNmbr)
                            TotalsDct.Item(CellColor) = 0
                            TotalsDct.Remove(CellColor)
                            Dim kk As Dictionary(Of Color, Integer).KeyCollection = TotalsDct.Keys
                            For i As Integer = 0 To kk.Count - 1
                                If TotalsDct.Item(kk(i)) > RwNmbr Then
                                    TotalsDct.Item(kk(i)) -= 1
                                End If
                            Next
                        Else
                            .Avg = (.Sum / .Cnt).RoundAs(4)
                        End If
                    End With
                    TotalsGrid.RefreshData()
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Repaints every recorded cell with its original background but leaves ColoredCells and the
    ''' totals untouched. Each key such as "R5C2" is split on "C" into row 5 and cell 2.
    ''' </summary>
    Private Sub RestoreBackgroundAllCells()
        Dim RwNmb As Integer
        For Each cl As String In ColoredCells
            Dim colnums() As String = Split(cl, "C")
            RwNmb = CInt(Mid(colnums(0), 2))
            Dim cellNum As Integer = CInt(colnums(1))
            Dim trw = GetRowByIndex(CInt(Mid(colnums(0), 2)))
            If Not IsNothing(trw) Then
                ' The visual cell for report cell n is taken at position n + 1 in the row's Cells
                ' collection.
                DirectCast(trw, TableRow).Cells(cellNum + 1).Background = New SolidColorBrush(RepRows(RwNmb).RowCells(cellNum).BackGround)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Undoes painting for the active cell only. It uses the indices held in ActiveRow, not the
    ''' cell's name, to build the key, so those indices must match the cell in ActiveCell.
    ''' </summary>
    Public Sub ClearUserColorsActiveCell()
        Dim CellColor As Color
        Dim LastColor As SolidColorBrush
        Dim tc As TableCell = TryCast(ActiveCell, TableCell)
        If Not IsNothing(tc) AndAlso Not IsNothing(ColoredCells) Then
            Dim TheFlowDoc As FlowDocument = myFlowDocument
            If ColoredCells.Contains("R" & ActiveRow.ActiveRow & "C" & ActiveRow.ActiveCell) Then
                LastColor = CType(tc.Background, SolidColorBrush)
                ' The painted colour is captured before the original background is restored,
                ' because it identifies the totals row the value must leave.
                If Not IsNothing(LastColor) Then CellColor = Color.FromArgb(LastColor.Color.A, LastColor.Color.R, LastColor.Color.G, LastColor.Color.B)
                tc.Background = New SolidColorBrush(RepRows(ActiveRow.ActiveRow).RowCells(ActiveRow.ActiveCell).BackGround)
                RepRows(ActiveRow.ActiveRow).RowCells(ActiveRow.ActiveCell).UserBackGround = Nothing
                ColoredCells.Remove("R" & ActiveRow.ActiveRow & "C" & ActiveRow.ActiveCell)
                Dim ParaValue As String = If(TypeOf tc.Blocks(0) Is Paragraph, CType(CType(tc.Blocks(0), Paragraph).Inlines(0), Run).Text, "")
                Dim nm As Decimal
                If Decimal.TryParse(ParaValue, nm) Then
                    ' With no totals dictionary yet, there is nothing to subtract, and the colour
                    ' change above is already done.
                    If IsNothing(TotalsDct) Then Exit Sub
                    If TotalsDct.ContainsKey(CellColor) Then
                        Dim RwNmbr As Integer = TotalsDct.Item(CellColor)
                        With CellsTotals(RwNmbr)
                            .Sum -= nm
                            .Cnt -= 1
                            If .Cnt = 0 Then
                                CellsTotals.RemoveAt(RwNmbr)
                                TotalsDct.Remove(CellColor)
                                Dim kk As Dictionary(Of Color, Integer).KeyCollection = TotalsDct.Keys
                                For i As Integer = 0 To kk.Count - 1
                                    If TotalsDct.Item(kk(i)) > RwNmbr Then
                                        TotalsDct.Item(kk(i)) -= 1
                                    End If
                                Next
                            Else
                                .Avg = (.Sum / .Cnt).RoundAs(4)
                            End If
                        End With
                        TotalsGrid.RefreshData()
                        ' The totals grid and panel are hidden once the last colour total is gone.
                        If CellsTotals.Count = 0 Then
                            TotalsGrid.Visibility = Windows.Visibility.Collapsed
                            TotalsPanel.Visibility = Windows.Visibility.Collapsed
                        End If
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Forgets all painted cells and totals, then redraws the page. CreateTableCell then falls back
    ''' to each cell's default background because no keys remain in ColoredCells. The panels are
    ''' hidden even when nothing was coloured.
    ''' </summary>
    Public Sub ClearUserColorsAll()
        If Not IsNothing(ColoredCells) AndAlso ColoredCells.Count > 0 Then
            ColoredCells.Clear()
            InitColorsTotals()
            TotalsGrid.RefreshData()
        End If
        TotalsPanel.Visibility = Windows.Visibility.Collapsed
        TotalsGrid.Visibility = Windows.Visibility.Collapsed
        ReDrawActivePage()
    End Sub

    ''' <summary>
    ''' Rebuilds the details document so that it contains only the report title. The document is
    ''' attached to DetailsPanelSc only when that viewer has none yet.
    ''' </summary>
    Public Sub FillDetail()
        If IsNothing(DetailsDocument) Then DetailsDocument = New FlowDocument
        DetailsDocument.Blocks.Clear()
        If IsNothing(DetailsPanelSc.Document) Then DetailsPanelSc.Document = DetailsDocument
        Dim Newpara As New Paragraph
        Settings.SetFonts(Newpara)
        Newpara.FontSize = Application.Current.MainWindow.FontSize
        Newpara.Inlines.Add(New Run(ReportTitle))
        DetailsDocument.Blocks.Add(Newpara)
    End Sub

End Class
