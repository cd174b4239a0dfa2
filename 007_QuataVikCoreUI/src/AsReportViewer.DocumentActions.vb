' Implements the report viewer's document-level actions: cell formatting, status and active-row
' display, refresh and redraw, record commands, document output and text search. Cell formatting
' merges cell, row and column styles into a final look. Record commands and document output act on
' the active or selected rows and hand the work to MyReport. Refresh resets selection, scrolling
' and totals before MyReport reloads data, and ShowUpdated then redraws rows, detail and chart.
' ShowDialog runs these in that order after the user accepts new parameters. ShowStatus reacts to
' change notifications named ActiveRowChanged and SelectedCountChanged.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Input

Partial Public Class AsReportViewer
    Inherits DevExpress.Xpf.Docking.DocumentPanel

    ''' <summary>
    ''' Resolves every display property of a table cell by precedence. A value in the cell's own
    ''' StyleCollection wins. For font weight, style and size, the row's style comes next. Then the
    ''' column's Caption* or Data* key applies, chosen by whether the row is a table caption. Last
    ''' comes a default. For example, a data-row cell with no FontSize, on a row with no FontSize,
    ''' in a column with DataFontSize 12, gets size 12. Without that column key it gets
    ''' DefaultRowFormat(RepRow, "FontSize").
    ''' </summary>
    Private Sub FormatCell(ByVal RepRowCell As AsRepRowCell, ByVal RepColumn As AsRepColumn, ByVal RepRow As AsRepRow)
        With RepColumn
            With RepRow
                With RepRowCell
                    ' Alignment skips the row level: only the column's CaptionAlignment or
                    ' DataAlignment can supply it before the Left default.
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
                    ' The fallback is keyed on the cell's StyleCollection, not on whether the
                    ' column step assigned anything. It therefore applies whenever that collection
                    ' still lacks the key at this point.
                    If Not .StyleCollection.ContainsKey("Alignment") Then
                        .Alignment = TextAlignment.Left
                    End If
                    If Not .StyleCollection.ContainsKey("FontWeight") Then
                        If RepRow.StyleCollection.ContainsKey("FontWeight") Then
                            .FontWeight = RepRow.StyleCollection("FontWeight")
                        Else
                            If RepRow.IsTableCaption Then
                                If RepColumn.StyleCollection.ContainsKey("CaptionFontWeight") Then
                                    .FontWeight = RepColumn.StyleCollection("CaptionFontWeight")
                                End If
                            Else
                                If RepColumn.StyleCollection.ContainsKey("DataFontWeight") Then
                                    .FontWeight = RepColumn.StyleCollection("DataFontWeight")
                                End If
                            End If
                        End If
                    End If
                    ' Font weight, style and size fall back to DefaultRowFormat for this row
                    ' rather than to a fixed value, so the default can differ from row to row.
                    If Not .StyleCollection.ContainsKey("FontWeight") Then
                        .FontWeight = DefaultRowFormat(RepRow, "FontWeight")
                    End If
                    If Not .StyleCollection.ContainsKey("FontStyle") Then
                        If RepRow.StyleCollection.ContainsKey("FontStyle") Then
                            .FontStyle = RepRow.StyleCollection("FontStyle")
                        Else
                            If RepRow.IsTableCaption Then
                                If RepColumn.StyleCollection.ContainsKey("CaptionFontStyle") Then
                                    .FontStyle = RepColumn.StyleCollection("CaptionFontStyle")
                                End If
                            Else
                                If RepColumn.StyleCollection.ContainsKey("DataFontStyle") Then
                                    .FontStyle = RepColumn.StyleCollection("DataFontStyle")
                                End If
                            End If
                        End If
                    End If
                    If Not .StyleCollection.ContainsKey("FontStyle") Then
                        .FontStyle = DefaultRowFormat(RepRow, "FontStyle")
                    End If
                    If Not .StyleCollection.ContainsKey("FontSize") Then

                        If RepRow.StyleCollection.ContainsKey("FontSize") Then
                            .FontSize = RepRow.StyleCollection("FontSize")
                        Else
                            If RepRow.IsTableCaption Then
                                If RepColumn.StyleCollection.ContainsKey("CaptionFontSize") Then
                                    .FontSize = RepColumn.StyleCollection("CaptionFontSize")
                                End If
                            Else
                                If RepColumn.StyleCollection.ContainsKey("DataFontSize") Then
                                    .FontSize = RepColumn.StyleCollection("DataFontSize")
                                End If
                            End If
                        End If
                    End If
                    If Not .StyleCollection.ContainsKey("FontSize") Then
                        .FontSize = DefaultRowFormat(RepRow, "FontSize")
                    End If
                    ' Currency settings come only from the column, never from the row. The
                    ' defaults are a length of 16 and a precision of 2 when neither the cell nor
                    ' the column gives them.
                    If Not .StyleCollection.ContainsKey("CurrencyLen") Then
                        If RepColumn.StyleCollection.ContainsKey("CurrencyLen") Then
                            .CurrencyLen = RepColumn.StyleCollection("CurrencyLen")
                        End If
                    End If
                    If Not .StyleCollection.ContainsKey("CurrencyLen") Then
                        .CurrencyLen = 16
                    End If
                    If Not .StyleCollection.ContainsKey("CurrencyPrecision") Then 'если число выводится без формата
                        If RepColumn.StyleCollection.ContainsKey("CurrencyPrecision") Then
                            .CurrencyPrecision = RepColumn.StyleCollection("CurrencyPrecision")
                        End If
                    End If
                    If Not .StyleCollection.ContainsKey("CurrencyPrecision") Then
                        .CurrencyPrecision = 2
                    End If
                    ' Borders are tested by emptiness of the cell's Borders collection rather than
                    ' by a StyleCollection key. No default is applied, so a cell may end with no
                    ' borders.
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
                    ' Background defaults to Transparent; foreground is reset to Nothing when no
                    ' style supplies it.
                    If Not .StyleCollection.ContainsKey("BackgroundColor") Then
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
    ''' Lighter variant for a cell that has no column. Alignment falls back straight to Left. Font
    ''' weight, style and size come from the row's style or else DefaultRowFormat. Currency, border
    ''' and colour properties are left untouched.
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

    Private Sub myHeader_ContextMenuOpening(ByVal sender As Object, ByVal e As System.Windows.Controls.ContextMenuEventArgs) Handles myHeader.ContextMenuOpening
        ' Marking the event handled suppresses the header's context menu.
        e.Handled = True
    End Sub

    Private Sub myHeader_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles myHeader.PreviewKeyDown
        ' PreviewKeyDown tunnels, so handling it here stops every key from reaching the header and
        ' anything inside it.
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Обновление соcтояния отдельных ячеек
    ''' </summary>
    Private Sub ShowStatus(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        ' On an active-row change with at least one row, the status texts are refreshed. The
        ' previously active row loses its highlight and bullet, and the new active row is
        ' highlighted.
        If e.PropertyName = "ActiveRowChanged" Then
            If RepRows.Count <> 0 Then
                ' A docked viewer reports through the hosting environment's status bar; a floating
                ' one writes to its own status labels.
                If Not Me.IsFloating Then
                    Settings.HostingEnvironment.StatusBarSelectedRows(String.Format(My.Resources.StatusSelectedRows, SelectedRows.Count))
                    ' ActiveRow is zero-based, so one is added for display: active index 4 of 20
                    ' rows shows as row 5 of 20.
                    Settings.HostingEnvironment.StatusBarCurrentRow(String.Format(My.Resources.StatusRows, ActiveRow.ActiveRow + 1, RepRows.Count))
                Else
                    StatusBarSelectedRows.Content = String.Format(My.Resources.StatusSelectedRows, SelectedRows.Count)
                    StatusBarCurrentRow.Content = String.Format(My.Resources.StatusRows, ActiveRow.ActiveRow + 1, RepRows.Count)
                End If
                ' A negative OldRowValue means no row was active before, so there is nothing to
                ' restore.
                If ActiveRow.OldRowValue >= 0 Then
                    Dim reprow = GetRowByIndex(ActiveRow.OldRowValue)
                    ' The old row is restored only when it is not the sender.
                    If Not IsNothing(reprow) AndAlso reprow IsNot sender Then
                        FillColor(reprow, True)
                        SetBullet(reprow, False)
                    End If
                End If
                ' FillColor is called here with the row index, whereas the restore above passes
                ' the row object returned by GetRowByIndex.
                FillColor(ActiveRow.ActiveRow, False)
            End If
        ElseIf e.PropertyName = "SelectedCountChanged" Then
            If Not Me.IsFloating Then
                Settings.HostingEnvironment.StatusBarSelectedRows(String.Format(My.Resources.StatusSelectedRows, SelectedRows.Count))
                Settings.HostingEnvironment.StatusBarCurrentRow(String.Format(My.Resources.StatusRows, ActiveRow.ActiveRow + 1, RepRows.Count))
            Else
                StatusBarSelectedRows.Content = String.Format(My.Resources.StatusSelectedRows, SelectedRows.Count)
                StatusBarCurrentRow.Content = String.Format(My.Resources.StatusRows, ActiveRow.ActiveRow + 1, RepRows.Count)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows or hides the arrow bullet on a table row. The row's first cell must start with a
    ''' BlockUIContainer, because CType rather than TryCast is used there. That container's child
    ''' must be a StackPanel whose second child, if present, is the bullet. Anything that is not a
    ''' TableRow is ignored.
    ''' </summary>
    Private Sub SetBullet(ByVal reprow As Object, ByVal ModeOn As Boolean)
        If Not IsNothing(TryCast(reprow, System.Windows.Documents.TableRow)) Then
            Dim r = CType(CType(reprow, System.Windows.Documents.TableRow).Cells(0).Blocks(0), System.Windows.Documents.BlockUIContainer)
            Dim s As System.Windows.Controls.StackPanel = Nothing
            If Not IsNothing(r) AndAlso Not IsNothing(r.Child) Then s = TryCast(r.Child, System.Windows.Controls.StackPanel)
            If Not IsNothing(s) Then
                If ModeOn Then
                    Dim img As New System.Windows.Controls.Image
                    img.Source = Settings.GetImage("bullet-arrow-right2.png", False, "")
                    img.Width = 8
                    img.Height = 10
                    System.Windows.Media.RenderOptions.SetBitmapScalingMode(img, Windows.Media.BitmapScalingMode.HighQuality)
                    img.HorizontalAlignment = HorizontalAlignment.Left
                    img.VerticalAlignment = VerticalAlignment.Center
                    img.Stretch = Windows.Media.Stretch.Uniform
                    img.Margin = New System.Windows.Thickness(0, 1, 2, 0)
                    ' Adding only while the panel has fewer than two children keeps repeated calls
                    ' from stacking several bullets.
                    If s.Children.Count < 2 Then s.Children.Add(img)
                ElseIf s.Children.Count > 1 Then
                    ' Turning the bullet off removes the child at index 1, the slot the bullet
                    ' occupies.
                    s.Children.RemoveAt(1)
                End If
            End If
        End If
    End Sub

    Public Sub Refresh()
        ' Nothing happens unless the report allows refreshing. Spreadsheet mode only reloads data
        ' and updates the bars.
        If MyReport.AllowRefresh Then
            If IsSPreadSheetMode Then
                MyReport.UpdateData()
                SetBarStates()
            Else
                ' bInRefresh is set here and is not cleared in this method.
                bInRefresh = True
                If Not IsNothing(SelectedRows) Then SelectedRows.Clear()
                ' Colour marks and their totals are reset only when some cells were coloured, to
                ' avoid rebuilding the totals grid needlessly.
                If Not IsNothing(ColoredCells) AndAlso ColoredCells.Count > 0 Then
                    ColoredCells.Clear()
                    InitColorsTotals()
                    TotalsGrid.RefreshData()
                End If
                ActiveRow.ActiveCell = 0

                TotalsGrid.Visibility = Windows.Visibility.Collapsed
                TotalsPanel.Visibility = Windows.Visibility.Collapsed

                ActiveRow.SelectedCount = 0

                ' Scrolling returns to the top. The maximum is taken from RepRows before
                ' UpdateData runs, so it reflects the rows present at this moment, and with no
                ' rows it becomes -1. ShowUpdated recalculates it afterwards.
                scb.Value = 0
                scb.Maximum = RepRows.Count - 1
                FillVisiblePart(0, False)
                MyReport.UpdateData()

                SetBarStates()
                ' The context menu is created once and then emptied on every refresh, so items are
                ' built again for the new data.
                If IsNothing(ReportContextMenu) Then
                    ReportContextMenu = New DevExpress.Xpf.Bars.PopupMenu()
                End If
                ReportContextMenu.ItemLinks.Clear()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Redraws the viewer after data has changed: caption and tooltip come from the report, and
    ''' spreadsheet mode redisplays through Show.
    ''' </summary>
    Public Sub ShowUpdated()
        Caption = MyReport.Caption()
        ToolTip = MyReport.CaptionToolTip()

        If IsSPreadSheetMode Then
            Show(Nothing, True)
        Else
            ' The visible part is filled only when rows exist.
            If RepRows.Count > 0 Then
                FillVisiblePart(0)
            End If

            scb.Maximum = RepRows.Count - 1

            FillDetail()

            ' With no chart, the chart panel is hidden but still occupies layout space, since
            ' Hidden rather than Collapsed is used.
            If Not IsNothing(Chart) Then
                ChartPanel.Content = Chart
                ChartPanel.Visibility = Windows.Visibility.Visible
            Else
                ChartPanel.Visibility = Windows.Visibility.Hidden
            End If
        End If
    End Sub

    ''' <summary>
    ''' Добавление нового элемента в отчет
    ''' </summary>
    Public Sub Add()
        ' Each record command follows the same sequence: it checks the connection, stores the
        ' report caption and a localized action name as operation context, then passes the active
        ' row's info to the matching MyReport method.
        Settings.CheckConnectionState()
        Settings.HostingEnvironment.BOS().CSBase().StoreOperationContext(MyReport.Caption(), My.Resources.NewAdd)
        MyReport.Add(ActiveRowInfo)
    End Sub

    ''' <summary>
    ''' Редактирование выделенной строки
    ''' </summary>
    Public Sub Edit()
        Settings.CheckConnectionState()
        Settings.HostingEnvironment.BOS().CSBase().StoreOperationContext(MyReport.Caption(), My.Resources.Edit)
        MyReport.Edit(ActiveRowInfo)
    End Sub

    ''' <summary>
    ''' Просмотр выделенной строки
    ''' </summary>
    Public Sub View()
        Settings.CheckConnectionState()
        Settings.HostingEnvironment.BOS().CSBase().StoreOperationContext(MyReport.Caption(), My.Resources.View)
        MyReport.View(ActiveRowInfo)
    End Sub

    ''' <summary>
    ''' Удаление выделенной строки
    ''' </summary>
    Public Sub Delete()
        Settings.CheckConnectionState()
        Settings.HostingEnvironment.BOS().CSBase().StoreOperationContext(MyReport.Caption(), My.Resources.Delete)
        MyReport.Delete(ActiveRowInfo)
    End Sub

    ''' <summary>
    ''' Создание копии выделенной строки
    ''' </summary>
    Public Sub CreateCopy()
        Settings.CheckConnectionState()
        Settings.HostingEnvironment.BOS().CSBase().StoreOperationContext(MyReport.Caption(), My.Resources.Copy)
        MyReport.CreateCopy(ActiveRowInfo)
    End Sub

    ''' <summary>
    ''' Отображение документа для выделенной строки отчета
    ''' </summary>
    Public Sub DocumentHistory()
        Settings.CheckConnectionState()
        Settings.HostingEnvironment.BOS().CSBase().StoreOperationContext(MyReport.Caption(), My.Resources.ShowDocumentLog)
        MyReport.DocumentHistory(ActiveRowInfo)
    End Sub

    ''' <summary>
    ''' Builds the document output for the selection in the given print mode. With several selected
    ''' rows, template previews are merged into one report with continuous page numbering. Previews
    ''' of any other type are collected by their text as files to merge. Per-row failures are
    ''' gathered and shown together at the end instead of stopping the loop.
    ''' </summary>
    Private Sub CreateDoc(mode As PrintMode)
        Dim allDocs As XtraReportTemplate = Nothing
        Dim rows As SortedDictionary(Of Integer, Object) = SelectedRows
        Dim hasDoc As Boolean = False
        Dim attachedFiles As New List(Of String)
        Dim docFile As String = ""
        Dim PreviewErrors As New EnumerateErrorsReportViewer(My.Resources.PreviewErrorsReportTitle, "PreviewDocsErrors")
        ' The wait cursor covers only the multi-row loop and is cleared right after it.
        If rows.Count > 1 Then
            Mouse.OverrideCursor = Cursors.Wait
            allDocs = New XtraReportTemplate
            allDocs.CreateDocument()
            allDocs.PrintingSystem.ContinuousPageNumbering = True
            For Each ind As Integer In rows.Keys
                Try
                    ' A preview that is not an XtraReportTemplate is treated as a file path
                    ' through ToString and marks that attached files exist.
                    Dim preview = MyReport.CreatePreview(rows(ind))
                    Dim doc = TryCast(preview, XtraReportTemplate)
                    If Not IsNothing(doc) Then
                        allDocs.Pages.AddRange(doc.Pages)
                    Else
                        If IsNothing(preview) Then
                            ' A missing template is raised as a DocumentPreviewException carrying
                            ' the row cast to a Guid, then caught by the handler below so the loop
                            ' goes on with the next row.
                            Throw New DocumentPreviewException(My.Resources.PrintTemplateNotFound, CType(rows(ind), Guid))
                        Else
                            attachedFiles.Add(preview.ToString())
                            hasDoc = True
                        End If
                    End If
                Catch ex As DocumentPreviewException
                    ' When an ISN is known, the error text is extended, after a tab, with the
                    ' host's description of that document.
                    If ex.ISN <> Guid.Empty Then
                        PreviewErrors.AddError(ex.Message + vbTab + Settings.HostingEnvironment.getDocumentDescription(ex.ISN), ex.ISN)
                    Else
                        PreviewErrors.AddError(ex.Message, Guid.Empty)
                    End If
                Catch ex As Exception
                    PreviewErrors.AddError(ex.Message, Guid.Empty)
                End Try
            Next
            Mouse.OverrideCursor = Nothing
        Else
            Dim row As Object
            ' With one selected row that row is used; with no selection the active row is used
            ' instead. A Nothing row ends the method silently.
            If rows.Count = 1 Then
                row = rows(rows.Keys(0))
            Else
                row = ActiveRowInfo()
            End If
            If IsNothing(row) Then Return
            Dim doc = MyReport.CreatePreview(row)
            If IsNothing(doc) Then
                MessageBox.Show(My.Resources.PrintTemplateNotFound)
                Return
            End If
            ' A single non-template preview is opened with Process.Start on its text rather than
            ' printed.
            If Not TypeOf (doc) Is XtraReportTemplate Then
                Process.Start(doc.ToString())
                Return
            End If
            ModPrint.DocumentPrint(CType(doc, XtraReportTemplate), mode, 1, CType(doc, XtraReportTemplate).Tag, True, "")
            Return
        End If

        If Not IsNothing(allDocs) Then
            allDocs.Tag = My.Resources.Documents
        End If
        ' The merged report is output only if at least one page was collected. If files are
        ' attached and the mode is Word export, docFile is passed so the pages can be merged with
        ' those files.
        If Not IsNothing(allDocs) AndAlso allDocs.Pages.Count <> 0 Then
            If hasDoc AndAlso mode = PrintMode.ExportToWord Then
                ModPrint.DocumentPrint(allDocs, mode, 3, My.Resources.Documents, False, docFile)
            Else
                ModPrint.DocumentPrint(allDocs, mode, 3, My.Resources.Documents, True, "")
            End If
        End If
        If hasDoc Then
            ' Attached files are merged for every mode; the two flags are the inverse of each
            ' other, both derived from whether the mode is Print.
            DataViewPanel.MergeDocxFiles(docFile, attachedFiles, mode <> PrintMode.Print, mode = PrintMode.Print)
        End If

        ' Collected errors are shown only after all output is done, so a partly failed batch still
        ' produces the documents that succeeded.
        If PreviewErrors.HasErrors Then PreviewErrors.Show(False, True)
    End Sub

    ''' <summary>
    ''' Вывод на экран документа для выделенной строки
    ''' </summary>
    Public Sub Preview()
        CreateDoc(PrintMode.PrintPreview)
    End Sub

    ''' <summary>
    ''' Выгрузка документа в Excel
    ''' </summary>
    Public Sub ExportExcel()
        CreateDoc(PrintMode.ExportToExcel)
    End Sub

    ''' <summary>
    ''' Выгрузка документа в Word
    ''' </summary>
    Public Sub ExportWord()
        CreateDoc(PrintMode.ExportToWord)
    End Sub

    ''' <summary>
    ''' Выполнить макрос по умолчанию
    ''' </summary>
    Public Sub ExecDefaultFunction()
        MyReport.ExecuteDefaultFunction()
    End Sub

    ''' <summary>
    ''' Выполняет запрос пользователя на изменение параметров отчета
    ''' </summary>
    Public Sub ShowDialog()
        ' Data is reloaded and redrawn only when the report supports a parameter dialog and the
        ' dialog returns True.
        If MyReport.DialogSupported AndAlso MyReport.ShowDialog(True, True) Then
            SetBarStates()
            Refresh()
            ShowUpdated()
        End If
    End Sub

    Public Function DialogSupported() As Boolean
        ' Returns False instead of failing when no report is attached.
        If MyReport Is Nothing Then Return False
        Return MyReport.DialogSupported
    End Function

    Public Sub SetFocus()
        Keyboard.Focus(myFlowDocument)
    End Sub

    ''' <summary>
    ''' Returns the index of the next row containing the text, or -1. It also moves to the found row
    ''' or shows a not-found message.
    ''' </summary>
    Public Function FindText(SearchInfo As QuataVik.Core.UI.AsFindInfo) As Integer
        ' Backslashes are doubled and dots escaped, and a whole-word search is wrapped in \b
        ' before the dots are escaped. For example, "a.b" with WholeWord becomes "\ba\.b\b", and
        ' "x\y" becomes "x\\y".
        Dim Pattern As String = Replace(SearchInfo.Pattern, "\", "\\")
        If SearchInfo.WholeWord Then Pattern = "\b" & Pattern & "\b"
        Pattern = Replace(Pattern, ".", "\.")
        Dim currindex As Integer = ActiveRow.ActiveRow
        ' With no active row the index becomes -1. A Back search then starts at row 0, while any
        ' other direction scans nothing and reports not found.
        If currindex < 0 Then currindex = -1
        Dim res As Integer = -1
        Select Case SearchInfo.SearchDirection
            Case FindDirection.Back
                ' Back scans indexes after the active row toward the end, excluding the active row
                ' itself, and stops at the first match.
                For i As Integer = currindex + 1 To RepRows.Count - 1
                    If RepRows(i).FindText(Pattern, SearchInfo.IgnoreCase) >= 0 Then
                        res = i
                        Exit For
                    End If
                Next
            ' Every direction other than Back searches upward.
            Case Else
                For i As Integer = currindex - 1 To 0 Step -1
                    If RepRows(i).FindText(Pattern, SearchInfo.IgnoreCase) >= 0 Then
                        res = i
                        Exit For
                    End If
                Next
        End Select
        If res > -1 Then
            NavigateToRowByIndex(res)
        Else
            MessageBox.Show(My.Resources.NoFound, My.Resources.Find)
        End If
        Return res
    End Function

End Class
