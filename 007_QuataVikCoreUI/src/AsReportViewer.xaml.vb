' Handles keyboard and mouse-wheel navigation for a report viewer panel whose rows are drawn into
' a document as TableRows named "Row" plus their index. RepRows holds every report row, but only
' the range FilledStartValue..FilledEndValue is materialized, so the navigation methods look rows
' up by name, extend that range with AddRepRow when a neighbour is missing, move
' ActiveRow.ActiveRow, scroll with NavigateToRow and keep the scb scrollbar in step. Marked rows
' live in SelectedRows, keyed by row index, with ActiveRow.SelectedCount kept equal to its size.
' PreviewKeyDown takes the search keys first and passes the rest to Report_PreviewKeyDown only
' while MainReportPanel is active.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports QuataVik.Core.Interfaces
Imports QuataVik.Core.Structures
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Docking

Partial Public Class AsReportViewer
    Inherits DocumentPanel


    ''' <summary>
    ''' Gate for the wheel handler: while it holds 1, the next wheel event is spent only on setting
    ''' it to 2.
    ''' </summary>
    Private Property MouseWheelCount As Integer
        Get
            Return _MouseWheelCount
        End Get
        Set(value As Integer)
            _MouseWheelCount = value
        End Set
    End Property

    ''' <summary>
    ''' Wheel over the report: Ctrl scrolls sideways, plain wheel materializes up to five more rows
    ''' in the wheel's direction and then scrolls the vertical viewer.
    ''' </summary>
    Private Sub myFlowDocument_PreviewMouseWheel(sender As Object, e As MouseWheelEventArgs)
        If RepRows.Count = 0 Then Exit Sub

        ' This branch leaves e.Handled False, so the swallowed event continues to other handlers.
        If MouseWheelCount = 1 Then
            MouseWheelCount = 2
            Exit Sub
        Else
            MouseWheelCount = 2
        End If

        ' Ctrl+wheel becomes horizontal scrolling of sch by the raw delta, so one notch of -120
        ' moves the offset 120 units right.
        If Keyboard.Modifiers = ModifierKeys.Control Then
            If Not IsNothing(sch) Then sch.ScrollToHorizontalOffset(sch.HorizontalOffset - e.Delta)
            e.Handled = True
            Exit Sub
        End If

        ' A negative delta means wheel down, so rows are added after the filled range. The loop
        ' rereads FilledEndValue on each pass, so it relies on AddRepRow moving that bound, and it
        ' stops adding at the last report row.
        If e.Delta < 0 Then
            For i = 1 To 5
                If FilledEndValue < RepRows.Count - 1 Then
                    AddRepRow(RepRows(FilledEndValue + 1), FilledEndValue + 1, True, Nothing)
                End If
            Next
            ' Dividing by 5 slows the scroll: a delta of -120 raises the vertical offset by 24.
            scrl.ScrollToVerticalOffset(scrl.VerticalOffset - e.Delta / 5) ' значением e.Delta можно управлять со скоростью
            ' The scrollbar shows the filled edge in the scroll direction, not the exact top row.
            scb.Value = FilledEndValue
        Else
            ' Wheel up mirrors the branch above: up to five rows are prepended before
            ' FilledStartValue, stopping at row 0.
            For i = 1 To 5
                If FilledStartValue > 0 Then
                    AddRepRow(RepRows(FilledStartValue - 1), FilledStartValue - 1, False, Nothing)
                End If
            Next
            scrl.ScrollToVerticalOffset(scrl.VerticalOffset - e.Delta / 5)
            scb.Value = FilledStartValue
        End If
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Scrolls the minimum amount that brings the start of row rownum into view. It does nothing if
    ''' that row is not materialized or is not a TableRow.
    ''' </summary>
    Private Sub NavigateToRow(ByVal rownum As Integer)
        Dim row = GetRowByIndex(rownum)
        Dim sc As ScrollViewer

        Dim tr As TableRow

        Dim ContentStart As Rect

        If IsNothing(row) Then Exit Sub
        sc = FindScrollViewer(scV)

        tr = TryCast(row, TableRow)

        If Not IsNothing(tr) Then
            ' The rect is that of the row's first character, in the coordinates the viewer's
            ' viewport uses, so a Top of 0 means the viewport's top edge.
            ContentStart = tr.ContentStart.GetCharacterRect(LogicalDirection.Forward)
        Else
            Exit Sub
        End If

        If Not IsNothing(sc) Then
            ' A row above the viewport is aligned to the top edge. A row below is aligned to the
            ' bottom edge: with ViewportHeight 400 and Bottom 430 the offset grows by 30.
            If ContentStart.Bottom > sc.ViewportHeight OrElse ContentStart.Top < 0 Then
                If ContentStart.Top < 0 Then
                    sc.ScrollToVerticalOffset(sc.VerticalOffset + ContentStart.Top)
                Else
                    Dim a = sc.VerticalOffset
                    sc.ScrollToVerticalOffset(sc.VerticalOffset + ContentStart.Bottom - sc.ViewportHeight)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Concatenation binds looser than addition, so rownum 7 looks up "Row8". Nothing means the
    ''' neighbour is not materialized.
    ''' </summary>
    Private Function GetNext(ByVal rownum As Integer) As Object
        GetNext = LogicalTreeHelper.FindLogicalNode(scV, "Row" & rownum + 1)
    End Function

    Private Function GetPrevious(ByVal rownum As Integer) As Object
        GetPrevious = LogicalTreeHelper.FindLogicalNode(scV, "Row" & rownum - 1)
    End Function

    ''' <summary>
    ''' Returns Nothing for rows outside the materialized range, which callers use as a "must render
    ''' first" signal.
    ''' </summary>
    Private Function GetRowByIndex(ind As Integer) As Object
        Return LogicalTreeHelper.FindLogicalNode(scV, "Row" & ind)
    End Function

    ''' <summary>
    ''' Reverses the "Row" naming: works on a Paragraph or TableRow and returns -1 for any other
    ''' object or any name without a numeric tail.
    ''' </summary>
    Private Function GetRowIndex(TableOrParagraph As Object) As Integer
        Dim p = TryCast(TableOrParagraph, Paragraph)
        Dim Name As String = ""
        If Not IsNothing(p) Then
            Name = p.Name
        Else
            Dim t = TryCast(TableOrParagraph, TableRow)
            If Not IsNothing(t) Then Name = t.Name
        End If
        ' Mid is 1-based, so from the 4th character the "Row" prefix is skipped: "Row12" gives 12,
        ' while an empty name gives "" and so -1.
        If IsNumeric(Mid(Name, 4)) Then
            GetRowIndex = CInt(Mid(Name, 4))
        Else
            GetRowIndex = -1
        End If
    End Function


    ''' <summary>
    ''' Depth-first search of the visual tree for the first ScrollViewer, short-circuited to scrl
    ''' whenever that field is already set.
    ''' </summary>
    Private Function FindScrollViewer(el As DependencyObject) As ScrollViewer
        If Not IsNothing(scrl) Then Return scrl
        If VisualTreeHelper.GetChildrenCount(el) = 0 Then Return Nothing
        For i = 0 To VisualTreeHelper.GetChildrenCount(el) - 1
            Dim child = VisualTreeHelper.GetChild(el, i)

            If Not IsNothing(TryCast(child, ScrollViewer)) Then Return CType(child, ScrollViewer)

            Dim obj = FindScrollViewer(child)

            If Not IsNothing(obj) Then
                Return obj
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Depth-first search that returns the first Border found below el, or Nothing.
    ''' </summary>
    Private Function FindBorder(el As DependencyObject) As Border
        If VisualTreeHelper.GetChildrenCount(el) = 0 Then Return Nothing
        For i = 0 To VisualTreeHelper.GetChildrenCount(el) - 1
            Dim child = VisualTreeHelper.GetChild(el, i)

            If Not IsNothing(TryCast(child, Border)) Then Return CType(child, Border)

            Dim obj = FindBorder(child)

            If Not IsNothing(obj) Then
                Return obj
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Insert-key behaviour: toggles the mark on the active row and then moves the cursor down one
    ''' row, except on the last row.
    ''' </summary>
    Private Sub SelectRow()
        ' If the active row has scrolled out of the materialized range, the visible part is
        ' refilled around it before it is touched.
        If IsNothing(GetRowByIndex(ActiveRow.ActiveRow)) Then
            scb.Value = ActiveRow.ActiveRow
            FillVisiblePart(ActiveRow.ActiveRow, False)
        End If
        'Находим блок, в котором выделяется строка
        If SelectedRows.Keys.Contains(ActiveRow.ActiveRow) Then
            ' A marked row is unmarked and an unmarked one is added with its HiddenData, so
            ' pressing Insert twice on the same row restores the original state.
            SelectedRows.Remove(ActiveRow.ActiveRow)
            ActiveRow.SelectedCount -= 1
        Else
            SelectedRows.Add(ActiveRow.ActiveRow, RepRows(ActiveRow.ActiveRow).HiddenData)
            ActiveRow.SelectedCount += 1
        End If
        ' On the last row there is nowhere to move, so only that row's colouring is refreshed.
        If ActiveRow.ActiveRow = RepRows.Count - 1 Then
            FillColor(ActiveRow.ActiveRow, False)
            Exit Sub
        End If
        'Если дальше его найти не получилось - редактируем отображение, с учетом следующей строки
        If IsNothing(GetNext(ActiveRow.ActiveRow)) Then
            ' Materializes the next row when it is missing, so NavigateToRow below can find it by
            ' name.
            AddRepRow(RepRows(ActiveRow.ActiveRow + 1), ActiveRow.ActiveRow + 1, True, Nothing)
            GetRowByIndex(ActiveRow.ActiveRow + 1)
        End If
        'Устанавливаем курсор на следующей строке
        ActiveRow.ActiveRow += 1
        NavigateToRow(ActiveRow.ActiveRow)
        scb.Value += 1
        scV.UpdateLayout()
    End Sub

    ''' <summary>
    ''' Moves the cursor one row down without changing marks; does nothing on the last row.
    ''' </summary>
    Private Sub SelectNextRow()
        If ActiveRow.ActiveRow = RepRows.Count - 1 Then Exit Sub
        If IsNothing(GetRowByIndex(ActiveRow.ActiveRow)) Then
            scb.Value = ActiveRow.ActiveRow
            FillVisiblePart(ActiveRow.ActiveRow, False)
        End If
        'Находим блок, в котором выделяется строка
        'Если дальше его найти не получилось - редактируем отображение, с учетом следующей строки
        If IsNothing(GetNext(ActiveRow.ActiveRow)) Then
            ' Appends the next row only when it is not already in the document.
            AddRepRow(RepRows(ActiveRow.ActiveRow + 1), ActiveRow.ActiveRow + 1, True, Nothing)
        End If
        'Устанавливаем курсор на следующей строке
        ActiveRow.ActiveRow += 1
        NavigateToRow(ActiveRow.ActiveRow)
        scb.Value += 1
    End Sub

    ''' <summary>
    ''' Mirror of SelectNextRow: moves one row up, prepending the previous row if needed, and does
    ''' nothing on row 0.
    ''' </summary>
    Private Sub SelectPreviousRow()
        If ActiveRow.ActiveRow = 0 Then Exit Sub
        If IsNothing(GetRowByIndex(ActiveRow.ActiveRow)) Then
            scb.Value = ActiveRow.ActiveRow
            FillVisiblePart(ActiveRow.ActiveRow, False)
        End If

        If IsNothing(GetPrevious(ActiveRow.ActiveRow)) Then
            AddRepRow(RepRows(ActiveRow.ActiveRow - 1), ActiveRow.ActiveRow - 1, False, Nothing)
        End If

        ActiveRow.ActiveRow -= 1
        NavigateToRow(ActiveRow.ActiveRow)
        scb.Value -= 1
    End Sub

    ''' <summary>
    ''' Returns the first materialized TableRow whose end is not above the viewport, and reports its
    ''' end rect, index and the viewer through the ByRef arguments.
    ''' </summary>
    Private Function FindFirstVisibleRow(Optional ByRef startRect As Rect = Nothing, Optional ByRef rownum As Integer = -1, Optional ByRef sc As ScrollViewer = Nothing) As Object
        Dim tr1 As Object = Nothing
        sc = FindScrollViewer(scV)
        ' Without a viewer there are no coordinates to test, so the first filled row is taken as
        ' visible.
        If IsNothing(sc) Then
            tr1 = LogicalTreeHelper.FindLogicalNode(scV, "Row" & FilledStartValue)
            rownum = FilledStartValue
            Return tr1
        End If

        'Следующий алгоритм - избыточный.
        'ПРи изначальном режиме отображения, когда в просмотрщике только 10 строк, FilledStartValue - начальная из них.
        For i = FilledStartValue To FilledEndValue
            Dim row As Object
            row = GetRowByIndex(i)
            If IsNothing(row) Then Continue For

            Dim tr = TryCast(row, TableRow)
            If IsNothing(tr) Then Continue For

            ' The end of the row is measured, so a row only partly scrolled off the top still
            ' counts as visible.
            startRect = tr.ContentEnd.GetCharacterRect(LogicalDirection.Forward)
            ' A negative Bottom means the whole row lies above the viewport. If no filled row
            ' qualifies, the result is Nothing and rownum keeps its incoming value.
            If startRect.Bottom < 0 Then
                Continue For
            Else
                rownum = i
                tr1 = tr
                Exit For
            End If
        Next

        'Однако, при прокрутке мышкой может сложиться ситуация, когда первая отображаемая в scrollviewer строка
        'Окажется среди строк, которые в fd отображаются, однако, в scrollviewer отрицательная координата - т.е. оказались
        'оказались выше верхней границы.
        'В таком случае - первая видимая строка - та, следующая за последней невидимой.

        'Возвращаем индекс этой строки и нижнюю её координату

        If Not IsNothing(startRect) Then
            Return tr1
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Writes the end-of-row rect for rownum into Rect; when that row is not materialized, Rect
    ''' keeps the caller's value.
    ''' </summary>
    Private Sub FindRowPosition(ByVal rownum As Integer, ByRef Rect As Rect)
        Dim tr1 = TryCast(LogicalTreeHelper.FindLogicalNode(scV, "Row" & rownum), TableRow)
        If Not IsNothing(tr1) Then Rect = tr1.ContentEnd.GetCharacterRect(LogicalDirection.Forward)
    End Sub

    ''' <summary>
    ''' Scans the filled range from the bottom up for the last row whose end starts within the
    ''' viewport height. In the branch without a viewer, rownum is not set.
    ''' </summary>
    Private Function FindLastVisibleRow(Optional ByRef startRect As Rect = Nothing, Optional ByRef rownum As Integer = -1, Optional ByRef sc As ScrollViewer = Nothing) As Object
        Dim tr1 As Object = Nothing
        sc = FindScrollViewer(scV)
        If IsNothing(sc) Then
            tr1 = LogicalTreeHelper.FindLogicalNode(scV, "Row" & FilledEndValue)
            Return tr1
        End If

        For i = FilledEndValue To FilledStartValue Step -1
            tr1 = LogicalTreeHelper.FindLogicalNode(scV, "Row" & i)
            Dim tr = TryCast(tr1, TableRow)
            If IsNothing(tr) Then Continue For

            startRect = tr.ContentEnd.GetCharacterRect(LogicalDirection.Forward)
            ' Top up to ViewportHeight inclusive counts as visible, so a row starting exactly at
            ' the bottom edge is chosen.
            If startRect.Top <= sc.ViewportHeight Then
                rownum = i
                tr1 = tr
                Exit For
            End If
        Next

        If Not IsNothing(startRect) Then
            Return tr1
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Search keys are taken here before the report keys, so Ctrl+F and F3 are consumed here and do
    ''' not reach Report_PreviewKeyDown through this handler.
    ''' </summary>
    Private Sub myFlowDocument_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown

        'Поиск по тексту
        If e.Key = Key.F AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
            e.Handled = True
            ShowSearchPanel()
            Exit Sub
        ElseIf e.Key = Key.F3 Then
            ' Ctrl+F3 searches upward, plain F3 downward, and any other modifier leaves the
            ' direction box as it was.
            If Keyboard.Modifiers = ModifierKeys.Control Then
                'Поиск вверх
                chkSearchUp.IsChecked = True
            ElseIf Keyboard.Modifiers = ModifierKeys.None Then
                'Поиск вниз
                chkSearchUp.IsChecked = False
            End If
            SearchTextInreport()
            e.Handled = True
            Exit Sub
        ElseIf SearchPanel.IsActive AndAlso SearchPanel.Visibility = Visibility.Visible AndAlso _
            Keyboard.Modifiers = ModifierKeys.None Then
            ' With the search panel active and visible, Enter goes to the search panel instead of
            ' running the row's default function.
            If e.Key = Key.Enter OrElse e.Key = Key.Return Then
                SearchPanel_PreviewKeyDown(sender, e)
                Exit Sub
            End If
        End If

        ' Report keys are left unhandled when the report panel itself is not active.
        If Not MainReportPanel.IsActive Then
            e.Handled = False
            Exit Sub
        End If

        Report_PreviewKeyDown(sender, e)

    End Sub

    ''' <summary>
    ''' Key map for the report body. Most keys act only when RepRows is not empty and mark the event
    ''' handled only when they act.
    ''' </summary>
    Private Sub Report_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        ' Ctrl+F4 asks the hosting environment to close this panel.
        If e.Key = Key.F4 AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
            Settings.HostingEnvironment().ClosePanel(Me)
            e.Handled = True
            Exit Sub
        End If

        Select Case e.Key
            Case Key.Apps
                'Контекстное меню

                If RepRows.Count > 0 AndAlso ActiveRow.ActiveRow > -1 Then

                    ' The context menu is built for the active row's HiddenData; rows without
                    ' HiddenData get no menu.
                    Dim r = RepRows(ActiveRow.ActiveRow).HiddenData
                    If Not IsNothing(r) Then
                        Dim ro = GetRowByIndex(ActiveRow.ActiveRow)
                        ' The menu for the row is requested from MyReport before ReportContextMenu
                        ' is attached and shown, so the order matters.
                        MyReport.GetContextMenu(r)
                        BarManager.SetDXContextMenu(Me, ReportContextMenu)
                        ContextMenuManager.ShowElementContextMenu(Me)
                    End If


                End If
            Case Key.C
                If RepRows.Count > 0 AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
                    'Копируем текст
                    CopySelection()
                End If
            Case Key.Down
                'Курсор вниз

                If RepRows.Count > 0 Then
                    ' Throttles auto-repeat: a repeat arriving while StopRepeat is True is
                    ' swallowed and clears it, and the next one acts and sets it again. Holding
                    ' the key therefore moves on every second repeat. The flag is shared by Up,
                    ' Down, PageUp and PageDown.
                    If e.IsRepeat AndAlso StopRepeat Then
                        StopRepeat = False
                        e.Handled = True
                        Exit Sub
                    End If

                    ' Shift+Down is passed on unhandled, but StopRepeat is still set.
                    If Not Keyboard.Modifiers = ModifierKeys.Shift Then
                        SelectNextRow()
                        e.Handled = True
                    Else
                        e.Handled = False
                    End If
                    StopRepeat = True

                End If
            Case Key.Up
                'Курсор вверх

                If RepRows.Count > 0 Then
                    If e.IsRepeat AndAlso StopRepeat Then
                        StopRepeat = False
                        e.Handled = True
                        Exit Sub
                    End If

                    SelectPreviousRow()

                    StopRepeat = True
                    e.Handled = True

                End If
            Case Key.PageDown
                'Курсор вниз на страницу

                If RepRows.Count > 0 Then
                    If e.IsRepeat AndAlso StopRepeat Then
                        StopRepeat = False
                        e.Handled = True
                        Exit Sub
                    End If

                    ' Ctrl is passed through as a flag, so SelectPgDown decides what a Ctrl page
                    ' jump means.
                    If Keyboard.Modifiers = ModifierKeys.Control Then
                        SelectPgDown(True)
                    Else
                        SelectPgDown(False)
                    End If
                    e.Handled = True
                    StopRepeat = True
                End If

            Case Key.F3
                If RepRows.Count > 0 Then
                    If Keyboard.Modifiers = ModifierKeys.Control Then

                        ' With no stored pattern there is nothing to repeat, so the search panel
                        ' opens instead.
                        If gFindInfo.Pattern = "" Then
                            ShowSearchPanel()
                        Else
                            'Search up
                            gFindInfo.SearchDirection = FindDirection.Back
                            FindText(gFindInfo)
                        End If
                    Else
                        If gFindInfo.Pattern = "" Then
                            ShowSearchPanel()
                        Else
                            'Search down
                            gFindInfo.SearchDirection = FindDirection.Forward
                            FindText(gFindInfo)
                        End If

                    End If
                    e.Handled = True
                End If


            Case Key.F
                If RepRows.Count > 0 AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
                    ShowSearchPanel()
                    e.Handled = True
                End If

            Case Key.PageUp
                'Курсор вверх на страницу
                If RepRows.Count > 0 Then

                    If e.IsRepeat AndAlso StopRepeat Then
                        StopRepeat = False
                        e.Handled = True
                        Exit Sub
                    End If

                    If Keyboard.Modifiers = ModifierKeys.Control Then
                        SelectPgUp(True)
                    Else
                        SelectPgUp(False)
                    End If
                    StopRepeat = True
                    e.Handled = True
                End If

            Case Key.Home
                'В начало

                If RepRows.Count > 0 Then
                    ' The flag is True only when Ctrl is the sole modifier.
                    HomePressed(Keyboard.Modifiers = ModifierKeys.Control)
                    e.Handled = True
                End If

            Case Key.End
                'В конец

                If RepRows.Count > 0 Then
                    EndPressed(Keyboard.Modifiers = ModifierKeys.Control)
                    e.Handled = True
                End If

            Case Key.Left
                'Прокрутка влево

                If RepRows.Count > 0 Then
                    ' Arrow keys scroll sch sideways in fixed steps of 100 units.
                    sch.ScrollToHorizontalOffset(sch.HorizontalOffset - 100)
                    e.Handled = True
                End If

            Case Key.Right
                'Прокрутка вправо
                If RepRows.Count > 0 Then
                    sch.ScrollToHorizontalOffset(sch.HorizontalOffset + 100)
                    e.Handled = True
                End If

            Case Key.Insert
                'Выделение строки

                If RepRows.Count > 0 Then
                    SelectRow()
                    e.Handled = True
                End If

            Case Key.Subtract, Key.OemMinus
                'Отмена выделения всех строк

                If RepRows.Count > 0 Then
                    ' Clears every mark, but only the materialized rows are repainted here.
                    SelectedRows.Clear()
                    ActiveRow.SelectedCount = 0
                    ' Rows outside FilledStartValue..FilledEndValue are not in the document, so
                    ' only the filled range can be repainted.
                    For i = FilledStartValue To FilledEndValue
                        Dim ro = GetRowByIndex(i)
                        If Not IsNothing(ro) Then FillColor(ro, False)
                    Next
                    scV.UpdateLayout()
                    e.Handled = True
                End If

            Case Key.Add, Key.OemPlus
                'Выделение всех строк

                If RepRows.Count > 0 Then
                    If e.Key = Key.A AndAlso Keyboard.Modifiers <> ModifierKeys.Control Then
                        e.Handled = False
                        Exit Sub
                    End If

                    ' Marks every report row by index, including rows that are not materialized,
                    ' and repaints only the filled ones.
                    SelectedRows.Clear()
                    For i = 0 To RepRows.Count - 1
                        SelectedRows.Add(i, RepRows(i).HiddenData)
                    Next
                    ' The count is set directly because the dictionary was rebuilt with one entry
                    ' per row.
                    ActiveRow.SelectedCount = RepRows.Count

                    For i = FilledStartValue To FilledEndValue
                        Dim ro = GetRowByIndex(i)
                        If Not IsNothing(ro) Then FillColor(ro, False)
                    Next
                    scV.UpdateLayout()
                    e.Handled = True
                End If

            Case Key.Enter, Key.Return

                ' Plain Enter runs the report's default action. Enter with modifiers falls through
                ' unhandled.
                If RepRows.Count > 0 AndAlso Keyboard.Modifiers = ModifierKeys.None Then
                    ExecDefaultFunction()
                    e.Handled = True
                End If
            ' Unlisted keys are left unhandled so normal processing continues.
            Case Else
                e.Handled = False

        End Select
    End Sub


End Class
