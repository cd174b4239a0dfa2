' Renders a sliding window of report rows from RepRows into myFlowDocument and moves that window
' in response to keyboard and scrollbar navigation. Only rows from FilledStartValue to
' FilledEndValue exist as WPF TableRows, grouped into Tables by block name. AddRepRow trims the
' opposite end of the window once it grows past MaxRowCount plus a margin. The navigation routines
' compute a new window, rebuild or extend the document, then set ActiveRow.ActiveRow, call
' NavigateToRow and keep scb.Value equal to the row index. Row sizing, styling and coloring are
' applied as rows are added, and the copy routines export rows to the clipboard as tab-separated
' text.
Imports DevExpress.Xpf.Docking
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media

Partial Public Class AsReportViewer
    Inherits DocumentPanel
    ''' <summary>
    ''' Moves the view up one row. It reads the index of the first visible row, prepends row
    ''' FilledStartValue-1 in prepend mode (which can trim rows off the bottom), then activates the
    ''' row just above the old first visible one. Example: first visible row 40 gives
    ''' NavigateToRow(39) and scb.Value 39. When FilledStartValue is already 0, nothing is
    ''' prepended.
    ''' </summary>
    Private Sub ShiftDown()
        'Ақ парақта делме-дел жоғарыдағы бірінші жолға қаситы қатарды трегу
        Dim firstVisibleRowPosition As Rect
        Dim firstVisibleRowNumber As Integer
        Dim scrl As New ScrollViewer
        ' Fills firstVisibleRowNumber with the index of the topmost row currently in view.
        FindFirstVisibleRow(firstVisibleRowPosition, firstVisibleRowNumber, scrl)
        If FilledStartValue > 0 Then
            AddRepRow(RepRows(FilledStartValue - 1), FilledStartValue - 1, False)
        End If
        ' Lays out the newly inserted row before NavigateToRow tries to position it.
        scV.UpdateLayout()
        ' Clamps at row 0 so the target never goes negative.
        If firstVisibleRowNumber <= 0 Then firstVisibleRowNumber = 0 Else firstVisibleRowNumber -= 1
        NavigateToRow(firstVisibleRowNumber)
        scb.Value = firstVisibleRowNumber
    End Sub
    ''' <summary>
    ''' Ctrl+Home rebuilds the window from row 0 and activates it, doing nothing when there are no
    ''' rows or row 0 is already active. Plain Home only scrolls horizontally to the left edge.
    ''' </summary>
    Private Sub HomePressed(ControlPressed As Boolean)
        If ControlPressed Then
            If RepRows.Count = 0 Then Exit Sub
            If ActiveRow.ActiveRow = 0 Then Exit Sub
            scb.Value = 0
            FillVisiblePart(0, False)
            ActiveRow.ActiveRow = 0
            NavigateToRow(0)
            scV.UpdateLayout()
        Else
            sch.ScrollToLeftEnd()
        End If
    End Sub
    ''' <summary>
    ''' Ctrl+End rebuilds the window so that it ends at the last row. Plain End only scrolls
    ''' horizontally to the right edge.
    ''' </summary>
    Private Sub EndPressed(ControlPressed As Boolean)
        If ControlPressed Then
            If RepRows.Count = 0 Then Exit Sub
            scb.Value = scb.Maximum
            Dim newstart As Integer = -1
            Dim newEndValue As Integer = RepRows.Count - 1
            ' The range newstart..newEndValue is inclusive, so it holds MaxRowCount+1 rows.
            ' Example: 500 rows and MaxRowCount 50 give rows 449 to 499. With fewer rows than
            ' that, newstart clamps to 0.
            newstart = newEndValue - MaxRowCount
            If newstart < 0 Then newstart = 0
            myFlowDocument.Blocks.Clear()
            For i = newstart To newEndValue
                AddRepRow(RepRows(i), i)
            Next
            ActiveRow.ActiveRow = RepRows.Count - 1
            FilledStartValue = newstart
            FilledEndValue = newEndValue
            FilledWidth = scV.ActualHeight
            scb.Value = scb.Maximum
            NavigateToRow(RepRows.Count - 1)
            scV.UpdateLayout()
        Else
            sch.ScrollToRightEnd()
        End If
    End Sub
    ''' <summary>
    ''' Page down. The new window starts right after the last visible row, or in FastMode jumps
    ''' ahead by 5% of all rows. The window is rebuilt from there and its first row becomes active.
    ''' </summary>
    Private Sub SelectPgDown(Optional FastMode As Boolean = False)
        Dim fvr As Integer = -1
        Dim fa As Integer = ActiveRow.ActiveRow
        Dim ffp As Rect
        Dim FFV As Object = FindFirstVisibleRow(ffp, fvr, Nothing)
        Dim dy As Integer = fa - fvr
        Dim fvp As Rect
        ' Reuses fvr: after this call it holds the last visible row index instead of the first.
        Dim FVV As Object = FindLastVisibleRow(fvp, fvr, Nothing)

        Dim newstart As Integer = -1
        If FastMode Then
            ' The Double product is rounded when it is stored in the Integer. Example: 1000 rows
            ' with last visible row 60 give newstart 110.
            newstart = fvr + (RepRows.Count * 0.05)
        Else
            newstart = fvr + 1
        End If
        ' Clamps newstart and newEndValue to the last row index.
        If Not newstart <= RepRows.Count - 1 Then newstart = RepRows.Count - 1
        Dim newEndValue As Integer = newstart + MaxRowCount
        If Not newEndValue <= RepRows.Count - 1 Then newEndValue = RepRows.Count - 1
        myFlowDocument.Blocks.Clear()
        For i = newstart To newEndValue
            AddRepRow(RepRows(i), i)
        Next
        FilledStartValue = newstart
        FilledEndValue = newEndValue
        FilledWidth = scV.ActualHeight
        ActiveRow.ActiveRow = newstart
        NavigateToRow(newstart)
        scb.Value = ActiveRow.ActiveRow
    End Sub
    ''' <summary>
    ''' Page up that keeps the active row at the same offset from the top of the view. Example:
    ''' first visible 120, active 125 and MaxRowCount 50 give da 5, a window of rows 70 to 120 and
    ''' active row 75. FastMode steps back by 5% of all rows instead of MaxRowCount.
    ''' </summary>
    Private Sub SelectPgUp(Optional FastMode As Boolean = False)
        Dim fa As Integer = -1
        Dim da As Integer = ActiveRow.ActiveRow
        Dim fvp As Rect
        Dim FFV As Object = FindFirstVisibleRow(fvp, fa, Nothing)
        da = da - fa
        ' A negative offset, when the active row lies above the view, is treated as 0.
        If da < 0 Then da = 0
        Dim newstart As Integer = -1
        If FastMode Then
            newstart = fa - (RepRows.Count * 0.05)
        Else
            newstart = fa - MaxRowCount
        End If
        If newstart < 0 Then newstart = 0
        Dim newEndValue As Integer = newstart + MaxRowCount
        If Not newEndValue <= RepRows.Count - 1 Then newEndValue = RepRows.Count - 1
        myFlowDocument.Blocks.Clear()
        For i = newstart To newEndValue
            AddRepRow(RepRows(i), i)
        Next
        FilledStartValue = newstart
        FilledEndValue = newEndValue
        FilledWidth = scV.ActualHeight
        ' Keeps the active row inside the rebuilt window when the preserved offset would reach
        ' past its end.
        If newstart + da > newEndValue Then
            ActiveRow.ActiveRow = newEndValue
        Else
            ActiveRow.ActiveRow = newstart + da
        End If
        NavigateToRow(ActiveRow.ActiveRow)
        scb.Value = ActiveRow.ActiveRow
    End Sub
    ''' <summary>
    ''' Activates row rownum. If the row is at or before the last visible row and its TableRow is
    ''' already in the document, it only moves the highlight. Otherwise FindFillableArea supplies a
    ''' start and end range, and the document is rebuilt from it.
    ''' </summary>
    Private Sub NavigateToRowByIndex(rownum As Integer)
        'Бет құрамынан іздейді
        Dim fa As Integer = rownum
        Dim fa1 As Integer = -1
        Dim fvr As Object
        Dim fvp As Rect
        fvr = FindLastVisibleRow(fvp, fa1, Nothing)
        ' Uses fa1, which now holds the last visible row index.
        If rownum <= fa1 Then
            Dim fr = GetRowByIndex(rownum)
            ' GetRowByIndex returns Nothing when the row lies outside the rendered window, so
            ' control falls through to the rebuild.
            If Not IsNothing(fr) Then
                ActiveRow.ActiveRow = rownum
                NavigateToRow(rownum)
                Exit Sub
            End If
        End If
        'Бет құрамында жоқ трегеннен кейін осы тұсқа келеді
        fa1 = -1
        FindFillableArea(fa, fa1)
        myFlowDocument.Blocks.Clear()
        ' The active row becomes the range start fa as set by FindFillableArea, while the
        ' scrollbar below is set to rownum.
        ActiveRow.ActiveRow = fa
        For i = fa To fa1
            AddRepRow(RepRows(i), i)
        Next
        FilledStartValue = fa
        FilledEndValue = fa1
        FilledWidth = scV.ActualHeight
        scb.Value = rownum
    End Sub
    '#########################################################################################################################
    '                                   Reports Row Control Functions
    '#########################################################################################################################
    Private Sub AddRepRow(repRow As AsRepRow, ReportRowNum As Integer, Optional bAppendMode As Boolean = True, Optional FDocument As FlowDocument = Nothing)
        'Добавить строку отчета
        Dim rc As List(Of AsRepRowCell) = repRow.RowCells
        Dim i As Integer
        ' Computes widths and styles once per row; CreateTableCell below relies on them.
        GetRowSizeAndStyle(repRow)
        Dim rtbl As Table
        Dim fr As New TableRow
        Dim newBlockName As String = repRow.BlockName
        If IsNothing(FDocument) Then FDocument = myFlowDocument
        SetFonts(fr)
        fr.Name = "Row" & ReportRowNum
        ' Mouse and context-menu handlers are attached only to rows of the on-screen document.
        If FDocument Is myFlowDocument Then
            AddHandler fr.MouseLeftButtonDown, AddressOf SetActiveRow
            AddHandler fr.ContextMenuOpening, AddressOf TableRow_ContextMenuOpening
        End If
        Dim bc As TableCell = CreateBulletCell(ReportRowNum, FDocument Is myFlowDocument)
        fr.Cells.Add(bc)
        rtbl = Nothing
        If bAppendMode Then
            If FDocument.Blocks.Count > 0 Then
                ' An empty BlockName never matches, so each untitled row gets its own Table.
                If Not IsNothing(FDocument.Blocks.LastBlock.Tag) AndAlso FDocument.Blocks.LastBlock.Tag.ToString = newBlockName AndAlso newBlockName <> "" Then
                    rtbl = FDocument.Blocks.LastBlock
                End If
            End If
        Else
            If FDocument.Blocks.Count > 0 Then
                If Not IsNothing(FDocument.Blocks.FirstBlock.Tag) AndAlso FDocument.Blocks.FirstBlock.Tag.ToString = newBlockName AndAlso newBlockName <> "" Then
                    rtbl = FDocument.Blocks.FirstBlock
                End If
            End If
        End If
        If rtbl Is Nothing Then
            rtbl = New Table
            rtbl.Margin = New Thickness(0)
            rtbl.CellSpacing = 0
            rtbl.Tag = newBlockName
            rtbl.RowGroups.Add(New TableRowGroup)
            rtbl.Columns.Add(New TableColumn)
            rtbl.Columns(0).Width = New GridLength(GetBulletColWidth)
            If bAppendMode Then
                FDocument.Blocks.Add(rtbl)
            Else
                FDocument.Blocks.InsertBefore(myFlowDocument.Blocks.FirstBlock, rtbl)
            End If
        Else
            ' Refreshes the bullet column width, because GetBulletColWidth depends on the current
            ' RepRows.Count.
            rtbl.Columns(0).Width = New GridLength(GetBulletColWidth)
        End If
        ' Columns from the table definition are added only while the table has no rows yet, so a
        ' reused table does not get them twice.
        If newBlockName <> "" AndAlso TablesDefs.ContainsKey(newBlockName) AndAlso rtbl.RowGroups(0).Rows.Count = 0 Then
            Dim BlockDef = TablesDefs(newBlockName)
            For Each col In BlockDef.ColumnDefinitions
                Dim dx As New TableColumn
                dx.Width = New GridLength(col.WidthD)
                rtbl.Columns.Add(dx)
            Next
        End If
        Dim tc As TableCell
        For i = 0 To rc.Count - 1
            tc = CreateTableCell(ReportRowNum, rc(i), i)
            If FDocument Is myFlowDocument Then AddHandler tc.MouseLeftButtonDown, AddressOf SelectCell
            fr.Cells.Add(tc)
        Next
        ' Colors the row for the active, selected, caption or page-break state before it is
        ' attached.
        FillColor(fr)
        ' Counts rows in all Table blocks before the new row is inserted, so the real total is
        ' TotalRows+1.
        Dim TotalRows As Integer = 0
        For Each bl In FDocument.Blocks
            If Not IsNothing(TryCast(bl, Table)) Then TotalRows += CType(bl, Table).RowGroups(0).Rows.Count
        Next
        If FDocument Is myFlowDocument Then
            If bAppendMode = False Then
                rtbl.RowGroups(0).Rows.Insert(0, fr)
                FilledStartValue = ReportRowNum
                ' Trims only when the window is more than 10 rows over MaxRowCount, then cuts back
                ' to MaxRowCount counted rows. Example: MaxRowCount 50 and 61 counted rows remove
                ' 11 rows from the bottom, which leaves 51 rows including the new one.
                If TotalRows > MaxRowCount + 10 Then
                    Do While TotalRows > MaxRowCount
                        Dim t As Table
                        t = CType(FDocument.Blocks(FDocument.Blocks.Count - 1), Table)
                        TotalRows -= 1
                        t.RowGroups(0).Rows.RemoveAt(t.RowGroups(0).Rows.Count - 1)
                        If t.RowGroups(0).Rows.Count = 0 Then
                            ' A Table left with no rows is removed from the document, so the next
                            ' pass reads the new last block.
                            FDocument.Blocks.Remove(t)
                        End If
                        t = FDocument.Blocks.LastBlock
                        Dim r As TableRow = t.RowGroups(0).Rows(t.RowGroups(0).Rows.Count - 1)
                        ' Mid from character 4 drops the "Row" prefix. Example: "Row127" gives
                        ' 127, which becomes the new FilledEndValue.
                        FilledEndValue = CInt(Mid(r.Name, 4))
                    Loop
                    scrl.ScrollToHome()
                    scV.UpdateLayout()
                End If
            Else
                FilledEndValue = ReportRowNum
                rtbl.RowGroups(0).Rows.Add(fr)
                ' Mirror of the prepend case: rows are removed from the top and FilledStartValue
                ' is read from the name of the new first row.
                If TotalRows > MaxRowCount + 10 Then
                    Do While TotalRows > MaxRowCount
                        Dim t As Table
                        t = FDocument.Blocks(0)
                        TotalRows -= 1
                        t.RowGroups(0).Rows.RemoveAt(0)
                        If t.RowGroups(0).Rows.Count = 0 Then
                            FDocument.Blocks.Remove(t)
                        End If
                        t = FDocument.Blocks.FirstBlock
                        Dim r As TableRow = t.RowGroups(0).Rows(0)
                        FilledStartValue = CInt(Mid(r.Name, 4))
                    Loop
                    scrl.ScrollToHome()
                    scV.UpdateLayout()
                End If
            End If
        Else
            If bAppendMode = False Then
                rtbl.RowGroups(0).Rows.Insert(0, fr)
            Else
                FilledEndValue = ReportRowNum
                rtbl.RowGroups(0).Rows.Add(fr)
            End If
        End If

    End Sub
    ''' <summary>
    ''' Creates the leftmost cell, named "Cell" followed by the index. When FillNumber is set, it
    ''' shows the 1-based row number and selects the row on click. Without FillNumber the cell stays
    ''' empty apart from padding and border.
    ''' </summary>
    Private Function CreateBulletCell(RowNum As Integer, Optional FillNumber As Boolean = True) As TableCell
        Dim c0 As New TableCell
        c0.Padding = New Thickness(2, 2, 0, 0)
        c0.BorderBrush = Brushes.White
        c0.BorderThickness = New Thickness(0.5, 0.5, 1, 0.5)
        c0.Name = "Cell" & RowNum
        Dim p As New StackPanel
        p.HorizontalAlignment = HorizontalAlignment.Stretch
        p.VerticalAlignment = VerticalAlignment.Center
        p.Background = Brushes.Transparent
        p.Orientation = Orientation.Horizontal
        If FillNumber Then
            c0.Blocks.Add(New BlockUIContainer(p))
            Dim t As New TextBlock
            t.HorizontalAlignment = HorizontalAlignment.Left
            ' Leaves 13 units of the bullet column free beside the number text.
            t.Width = GetBulletColWidth() - 13
            t.Text = RowNum + 1
            p.Children.Add(t)
            AddHandler c0.MouseLeftButtonDown, AddressOf SelectRow
            c0.Background = RepBulletBackgroundBrush()
            ' These are reference comparisons, so only the shared Brushes.White and Brushes.Black
            ' instances pick gray or white text. Any other brush gets black text.
            If c0.Background Is Brushes.White Then
                c0.Foreground = Brushes.Gray
            ElseIf c0.Background Is Brushes.Black Then
                c0.Foreground = Brushes.White
            Else
                c0.Foreground = Brushes.Black
            End If
            c0.FontSize = 10
        End If
        Return c0
    End Function
    ''' <summary>
    ''' Widens the bullet column with the number of digits in the total row count. Example: 1500
    ''' rows give 45, and 80 rows give 30.
    ''' </summary>
    Private Function GetBulletColWidth() As Integer
        If RepRows.Count <= 9 Then Return 25
        If RepRows.Count <= 99 Then Return 30
        If RepRows.Count <= 999 Then Return 35
        Return 45
    End Function
    ''' <summary>
    ''' Copies the selected rows, or only the active row when nothing is selected, to the clipboard
    ''' as tab-separated text and returns it. It returns an empty string when there is neither a
    ''' selection nor an active row.
    ''' </summary>
    Private Function CopySelection() As String
        If SelectedRows.Count = 0 Then
            If ActiveRow Is Nothing OrElse ActiveRow.ActiveRow = -1 Then Return ""
        End If
        Dim s As String = ""       'tsv
        If SelectedRows.Count = 0 Then
            Dim rc As List(Of AsRepRowCell) = RepRows(ActiveRow.ActiveRow).RowCells
            For i = 0 To rc.Count - 1
                ' A tab precedes every value, including the first, so each line starts with a tab.
                s &= vbTab & rc(i).sValue.ToString
            Next
            rc = Nothing
            s &= vbCrLf
        Else
            ' Rows are written in the enumeration order of SelectedRows.Keys, not sorted by index.
            For Each index In SelectedRows.Keys
                Dim rc As List(Of AsRepRowCell) = RepRows(index).RowCells
                For i = 0 To rc.Count - 1
                    s &= vbTab & rc(i).sValue.ToString
                Next
                rc = Nothing
                s &= vbCrLf
            Next
        End If
        Windows.Clipboard.Clear()
        Windows.Clipboard.SetDataObject(s)
        Return s
    End Function
    ''' <summary>
    ''' After a Yes/No confirmation that defaults to No, copies every row as tab-separated lines
    ''' through a MemoryStream. Each line starts with a tab and is ended by WriteLine.
    ''' </summary>
    Private Sub CopyAll()
        Dim fr = 0
        Dim tr = RepRows.Count - 1
        Dim ms = New System.IO.MemoryStream()
        If MessageBox.Show(My.Resources.CopyAll, My.Resources.Copy, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
            Dim sw As New System.IO.StreamWriter(ms)
            For i = fr To tr
                Dim Line As String = ""
                Dim rc As List(Of AsRepRowCell) = RepRows(i).RowCells
                For col = 0 To rc.Count - 1
                    Line &= vbTab & rc(col).sValue.ToString
                Next
                sw.WriteLine(Line)
                rc = Nothing
            Next
            ' Flushes so that the MemoryStream holds all the text written through the
            ' StreamWriter.
            sw.Flush()
            Dim sr = New System.IO.StreamReader(ms)
            Windows.Clipboard.Clear()
            ' Rewinds the stream to the start, since writing left the position at the end and
            ' ReadToEnd would otherwise return nothing.
            ms.Seek(0, SeekOrigin.Begin)
            Windows.Clipboard.SetDataObject(sr.ReadToEnd())
            MessageBox.Show(My.Resources.CopiedAll, My.Resources.CopyAll)
        End If
    End Sub
    ''' <summary>
    ''' Gives the fallback cell width for a value style when neither the cell nor the column
    ''' definition sets one. Any style not listed gets 150.
    ''' </summary>
    Private Function DefaultColWidth(style As AsRepColStyle) As Double
        'определяет ширину ячейки по умолчанию на основании стиля значения ячейки
        Select Case style
            Case AsRepColStyle.TextStyle : Return 250
            Case AsRepColStyle.CurrencyStyle : Return 150
            Case AsRepColStyle.BooleanStyle : Return 50
            Case AsRepColStyle.DateStyle : Return 80
            Case Else : Return 150
        End Select
    End Function
    ''' <summary>
    ''' Sizes and formats a row's cells once and then marks the row Rendered. For a block listed in
    ''' TablesDefs, each cell's width is the sum of the column widths it spans, using a default when
    ''' a column width is 0. Example: columns with widths 0 (text), 100 and 0 (date), with the first
    ''' cell spanning 2, give widths 350 and 80. Other rows take default widths per cell only when
    ''' unset.
    ''' </summary>
    Private Sub GetRowSizeAndStyle(repRow As AsRepRow)
        If repRow.Rendered Then Exit Sub
        'примечание: стили определены в классах (типах) данных, а не ячеек - ради эффективности
        FormatRow(repRow)  'определяет стиль всей строки (не ячейки/значения ячейки)
        Dim c As List(Of AsRepRowCell) = repRow.RowCells
        If TablesDefs.ContainsKey(repRow.BlockName) Then
            Dim tdef As AsRepTableDef = TablesDefs(repRow.BlockName)   'если текущая строка - табличное наименование
            For i = 0 To c.Count - 1
                'устанавливает ширину = 0 для форматирования динамической ширины после
                'последующего заполнения всей таблицы
                c(i).WidthD = 0
                ' A span below 1 is treated as 1, so every cell covers at least one column.
                If c(i).ColumnSpan < 1 Then c(i).ColumnSpan = 1
            Next
            Dim sdx As Integer = 0
            'размер и стиль ячеек согласно табличным описаниям
            'при необходимости применяется автоматическое выравнивание размера ячейки
            For i = 0 To c.Count - 1
                'накопление ширин каждой ячейки в соответствующую
                'колонку табличного представления
                For ix = sdx To sdx + c(i).ColumnSpan - 1
                    If tdef.ColumnDefinitions(ix).WidthD = 0 Then
                        c(i).WidthD += DefaultColWidth(tdef.ColumnDefinitions(ix).ValuesStyle)
                    Else
                        c(i).WidthD += tdef.ColumnDefinitions(ix).WidthD
                    End If
                Next
                'форматирует ячейку согласно соответствующей ячейке табличного описания
                FormatCell(c(i), tdef.ColumnDefinitions(sdx), repRow)
                If c(i).ColumnSpan > 1 Then
                    sdx += c(i).ColumnSpan
                Else
                    sdx += 1
                End If
            Next
        Else
            For i = 0 To c.Count - 1
                If c(i).WidthD = 0 Then c(i).WidthD = DefaultColWidth(c(i).ValueStyle)
                FormatCell(c(i), repRow)
            Next
        End If
        repRow.Rendered = True
    End Sub
    ''' <summary>
    ''' Copies any FontStyle, FontWeight or FontSize entries found in StyleCollection onto the row.
    ''' A text row whose first cell has no positive width is stretched to the page width.
    ''' </summary>
    Private Sub FormatRow(RepRow As AsRepRow)
        'AsRepRow name format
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
            If RepRow.RowType = AsRepRowType.Text AndAlso RepRow.RowCells.Count() > 0 AndAlso RepRow.RowCells(0).WidthD <= 0 Then
                RepRow.RowCells(0).WidthD = myFlowDocument.PageWidth
            End If
        End With
    End Sub
    ''' <summary>
    ''' Returns the default value for a row format key as an Object. FontStyle is always Normal,
    ''' FontWeight is Bold for caption and column-header rows and Normal otherwise, FontSize comes
    ''' from GetFontSize(False) for every style, and any other key returns Nothing.
    ''' </summary>
    Private Function DefaultRowFormat(RepRow As AsRepRow, FormatKey As String)
        Dim dFontsize As Double = GetFontSize(False)
        If FormatKey = "FontStyle" Then
            Return FontStyles.Normal
        End If
        Select Case RepRow.RowStyle
            Case AsRepRowStyle.CaptionRow
                Select Case FormatKey
                    Case "FontWeight" : Return FontWeights.Bold
                    Case "FontSize" : Return dFontsize
                End Select
            Case AsRepRowStyle.TableColumnsHeader
                Select Case FormatKey
                    Case "FontWeight" : Return FontWeights.Bold
                    Case "FontSize" : Return dFontsize
                End Select
            Case Else
                Select Case FormatKey
                    Case "FontWeight" : Return FontWeights.Normal
                    Case "FontSize" : Return dFontsize
                End Select
        End Select
        Return Nothing
    End Function
    ''' <summary>
    ''' Colors one row, given either its index or its TableRow; the missing one is looked up from
    ''' the other. The active row takes precedence unless DeSelect is set, then selected rows, then
    ''' the default by row kind. Rows not present in the document are skipped.
    ''' </summary>
    Private Sub FillColor(ReportRow As Object, Optional DeSelect As Boolean = False)
        'отмечает выбранные строки
        Dim fno As Integer
        If IsNothing(ReportRow) Then Exit Sub
        If IsNumeric(ReportRow) Then
            fno = CInt(ReportRow)
            ReportRow = GetRowByIndex(fno)
        Else
            fno = GetRowIndex(ReportRow)
        End If
        If IsNothing(ReportRow) Then Exit Sub
        Dim fr As TableRow
        fr = TryCast(ReportRow, TableRow)
        If Not IsNothing(fr) Then
            If fno = Me.ActiveRow.ActiveRow AndAlso Not DeSelect Then  'current active row
                fr.Background = Settings.GetActiveRowBrush()
                SetBullet(fr, True)
                If SelectedRows.Keys.Contains(fno) Then
                    ' The bullet cell of an active row that is also selected shows the selection
                    ' brush.
                    fr.Cells(0).Background = SelectedRowBrush
                Else
                    fr.Cells(0).Background = fr.Background
                End If
            Else
                If SelectedRows.Keys.Contains(fno) Then  'selected rows
                    If IsNothing(SelectedRowBrush) Then
                        ' Falls back to SandyBrown when no selection brush is set.
                        fr.Background = Brushes.SandyBrown
                    Else
                        fr.Background = SelectedRowBrush
                    End If
                    fr.Cells(0).Background = fr.Background
                Else
                    If RepRows(fno).IsTableCaption Then
                        fr.Background = Settings.GetBackgroundBrush()
                        fr.FontWeight = FontWeights.Bold
                        fr.Cells(0).Background = Settings.RepBulletBackgroundBrush()
                    Else
                        Select Case RepRows(fno).RowType
                            Case AsRepRowType.Text
                                fr.Background = Settings.GetBackgroundBrush()
                            Case Else
                                fr.Background = ModPrint.ThemeBackGroundBrush
                        End Select
                        fr.Cells(0).Background = Settings.RepBulletBackgroundBrush()
                    End If
                End If
            End If
        End If
        ' Page-break rows get a 2-unit blue bottom border on every cell, which replaces the
        ' borders set when the cells were created.
        If PageBreaks.ContainsKey(fno) AndAlso Not IsNothing(fr) Then
            For Each cc As TableCell In fr.Cells
                cc.BorderBrush = Brushes.Blue
                cc.BorderThickness = New Thickness(0, 0, 0, 2)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Increment events step one row with ShiftUp and decrement events one row with ShiftDown, for
    ''' small and large steps alike. ThumbPosition and ThumbTrack do not rebuild anything. Other
    ''' event types below ThumbTrack rebuild the window at scb.Value and make that row active.
    ''' </summary>
    Private Sub scb_Scroll(sender As Object, e As System.Windows.Controls.Primitives.ScrollEventArgs) Handles scb.Scroll
        If RepRows.Count = 0 Then Exit Sub
        Dim fa As Integer
        If e.ScrollEventType = Controls.Primitives.ScrollEventType.SmallIncrement Or e.ScrollEventType = Controls.Primitives.ScrollEventType.LargeIncrement Then
            ShiftUp()
            e.Handled = True
        ElseIf e.ScrollEventType = Controls.Primitives.ScrollEventType.SmallDecrement Or e.ScrollEventType = Controls.Primitives.ScrollEventType.LargeDecrement Then
            ShiftDown()
            e.Handled = True
        ElseIf e.ScrollEventType = Controls.Primitives.ScrollEventType.ThumbPosition Then
        ElseIf e.ScrollEventType < Controls.Primitives.ScrollEventType.ThumbTrack Then
            'custom jump
            fa = scb.Value
            FillVisiblePart(fa, False)
            ActiveRow.ActiveRow = fa
            e.Handled = True
        End If
        ' Whatever the event type, reaching Maximum runs the Ctrl+End path so that the last rows
        ' are rendered.
        If e.NewValue = scb.Maximum Then EndPressed(True)
        e.Handled = True
    End Sub
    ''' <summary>
    ''' A right click on non-blank selected text clears the custom menu and leaves the event
    ''' unhandled, so the standard menu can open. Otherwise it activates the clicked row, passes
    ''' that row's HiddenData to MyReport.GetContextMenu and shows ReportContextMenu. No menu
    ''' appears when the row has no HiddenData or the menu has no items.
    ''' </summary>
    Private Sub TableRow_ContextMenuOpening(sender As Object, e As System.Windows.Controls.ContextMenuEventArgs)
        Dim hid As Object = Nothing
        If Not IsNothing(scV.Selection) Then
            Dim th1 As TextPointer = scV.Selection.Start
            Dim th2 As TextPointer = scV.Selection.End
            Dim r = New TextRange(th1, th2)
            If r.Text.Trim <> "" Then
                BarManager.SetDXContextMenu(Me, Nothing)
                e.Handled = False
                Exit Sub
            End If
        End If
        SetActiveRow(sender, Nothing)
        If RepRows.Count <> 0 Then
            hid = RepRows(ActiveRow.ActiveRow).HiddenData
            If IsNothing(hid) Then
                e.Handled = True
                Exit Sub
            End If
            ' This runs before ReportContextMenu is inspected below. With no rows, the menu check
            ' runs on whatever ReportContextMenu already holds.
            MyReport.GetContextMenu(hid)
        End If
        If IsNothing(ReportContextMenu) OrElse ReportContextMenu.ItemLinks.Count = 0 Then
            e.Handled = True
            Exit Sub
        End If
        BarManager.SetDXContextMenu(Me, ReportContextMenu)
        DevExpress.Xpf.Bars.ContextMenuManager.ShowElementContextMenu(Me, DevExpress.Xpf.Bars.ContextMenuOpenReason.None)
        e.Handled = True
    End Sub
End Class
