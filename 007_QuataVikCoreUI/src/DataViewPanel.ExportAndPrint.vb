' Exports the panel's grid to Excel, prints and previews it, and drives grouping and sort display
' on the active grid view. Both Excel exports can first ask for a file name through
' ShowSaveDialog, write the file, then try to open it with its associated program, falling back to
' a message box. The data-aware export temporarily narrows the grid filter and hides custom total
' summaries, restoring both in its Finally block whatever happens. Printing goes through the
' report from CreateRep, except for card views, whose preview builds a printable link around a
' card template made by CardDataTemplate.
Imports DevExpress.Data
Imports DevExpress.Mvvm.POCO
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Core.Native
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Editors.Settings
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Printing
Imports DevExpress.XtraPrinting
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports QuataVik.Core.UI.Converters
Imports System.Windows.Data
Imports System.Windows.Media.Imaging
Imports DevExpress.Xpf.Map.Native

#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
Partial Public Class DataViewPanel
    Inherits DevExpress.Xpf.Docking.DocumentPanel
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Exports the report produced by CreateRep(False, False), so the sheet mirrors that report's
    ''' layout rather than the raw data; a Nothing report ends the call silently.
    ''' </summary>
    Public Sub ExportToExcel(sExportFormat As String, Optional sFilename As String = "export.xlsx", Optional SheetName As String = "Sheet1", Optional bShowSaveDialog As Boolean = True)
        ' A single-case Select Case True acts as an If: the dialog is shown only when requested,
        ' and cancelling it aborts the export before anything is written.
        Select Case True
            Case bShowSaveDialog
                If ShowSaveDialog(sExportFormat, sFilename) = False Then Return
        End Select

        Dim tmpReport As ReportGrid = CreateRep(False, False)

        If tmpReport Is Nothing Then Return

        Try
            ' The format test ignores case, and any value other than "XLS" yields an xlsx file.
            If sExportFormat.ToUpper = "XLS" Then
                Dim lOptions As New XlsExportOptions
                With lOptions
                    .ShowGridLines = False
                    .ExportMode = XlsExportMode.SingleFile
                    .SheetName = SheetName
                    .TextExportMode = TextExportMode.Value

                End With
                tmpReport.ExportToXls(sFilename, lOptions)
            Else
                Dim lOptions As New XlsxExportOptions
                With lOptions
                    .ShowGridLines = False
                    .ExportMode = XlsxExportMode.SingleFile
                    .SheetName = SheetName
                    .TextExportMode = TextExportMode.Value
                End With
                tmpReport.ExportToXlsx(sFilename, lOptions)
            End If
            Try
                ' Opens the file with the program registered for its extension; if that fails the
                ' export has still succeeded, so only a confirmation message is shown.
                Process.Start(sFilename)
            Catch ex As Exception
                MessageBox.Show(My.Resources.ExportOk & " " & sFilename, My.Resources.FileExport)
            End Try
        Catch ex As IO.IOException
            ' The lock case is recognised by matching the English message text with Like, where *
            ' stands for the file path; any other wording is passed to the error handler
            ' unchanged.
            If ex.Message Like "The process cannot access the file * because it is being used by another process." Then
                Dim fileLockedEx As New ASException(String.Format(My.Resources.ApplicationCannotAccessTheFile, sFilename))
                Settings.HostingEnvironment.ErrorHandler(fileLockedEx)
            Else
                Settings.HostingEnvironment.ErrorHandler(ex)
            End If
        Catch ex As Exception
            Settings.HostingEnvironment.ErrorHandler(ex)
        Finally
        End Try

    End Sub

    ''' <summary>
    ''' Exports the grid view's data itself (DataAware mode), then rewrites the file through a
    ''' spreadsheet document to add a title row, keeping the rewritten copy only if it looks sound.
    ''' </summary>
    Public Sub ExportToExcelDataAware(sExportFormat As String, Optional sFilename As String = "export.xlsx", Optional SheetName As String = "Sheet1", Optional bShowSaveDialog As Boolean = True)
        Select Case True
            Case bShowSaveDialog
                If ShowSaveDialog(sExportFormat, sFilename) = False Then Return
        End Select

        ' Records, by field name, the custom total summaries that were visible and hides them for
        ' the export; the Finally block makes only these visible again.
        Dim ListOfSummae As New Dictionary(Of String, String)
        For Each item As GridSummaryItem In Grid.TotalSummary
            If item.SummaryType = DevExpress.Data.SummaryItemType.Custom AndAlso item.Visible = True Then
                item.Visible = False
                ListOfSummae.Add(item.FieldName, "")
            End If
        Next

        ' When any row is selected, only selected rows are exported. The existing filter is
        ' parenthesised so its own Or clauses cannot bind to the added And: "[A]=1 or [B]=2"
        ' becomes "([A]=1 or [B]=2) and [Selected]=True". The original string is restored in
        ' Finally.
        Dim oldFilter As String = Grid.FilterString
        If GetSelectedAny() Then
            Dim sClause As String = oldFilter
            If sClause <> "" Then
                sClause = "(" & sClause & ") and [Selected]=True "
            Else
                sClause = "[Selected]=True"
            End If
            Grid.FilterString = sClause
        End If

        Try
            If sExportFormat.ToUpper = "XLS" Then
                Dim lOptions As New XlsExportOptionsEx
                With lOptions
                    .ShowGridLines = False
                    .ExportMode = XlsExportMode.SingleFile
                    .SheetName = SheetName
                    .ExportType = DevExpress.Export.ExportType.DataAware
                    .TextExportMode = TextExportMode.Value
                End With
                Grid.View.ExportToXls(sFilename, lOptions)
            Else
                Dim lOptions As New XlsxExportOptionsEx
                With lOptions
                    .ShowGridLines = False
                    .ExportMode = XlsxExportMode.SingleFile
                    .SheetName = SheetName
                    .TextExportMode = TextExportMode.Value
                    .ExportType = DevExpress.Export.ExportType.DataAware
                End With
                Grid.View.ExportToXlsx(sFilename, lOptions)
            End If
            ' Loads the exported file, inserts an empty first row on the first sheet and puts the
            ' panel caption there in 16-point bold, then saves the result beside the original with
            ' ".xlsx" appended to its name.
            Dim xSpread As New AsSpreadSheet
            xSpread.LoadFile(sFilename)
            Dim workbook As DevExpress.Spreadsheet.IWorkbook = xSpread.GetSpreadSheetControl.Document
            workbook.Worksheets(0).Rows.Insert(0)
            workbook.Worksheets(0).Cells(0, 0).Value = Me.Caption.ToString()
            workbook.Worksheets(0).Cells(0, 0).Font.Size = 16
            workbook.Worksheets(0).Cells(0, 0).Font.Bold = True
            Dim documentPath As String = sFilename + ".xlsx"
            workbook.SaveDocument(documentPath)

            Dim FInfo As IO.FileInfo = New IO.FileInfo(sFilename)
            Dim fSize As Long = FInfo.Length
            Dim FInfox As IO.FileInfo = New IO.FileInfo(sFilename + ".xlsx")
            Dim fSizex As Long = FInfox.Length

            ' The rewritten copy is rejected when it is empty or more than ten times smaller than
            ' the original; for example 500 KB against 40 KB gives 500 / 40 = 12.5, so the
            ' original is kept and the copy deleted. The else branch guarantees fSizex is not zero
            ' before dividing.
            Dim bEPPlusUnsuccessful As Boolean
            If fSizex = 0 Then
                bEPPlusUnsuccessful = True
            Else
                If (fSizex < fSize) And (fSize / fSizex > 10) Then
                    bEPPlusUnsuccessful = True
                Else
                    bEPPlusUnsuccessful = False
                End If
            End If
            ' On success the original is replaced by the rewritten copy under the original name;
            ' otherwise the untitled export stays and the copy is removed.
            If bEPPlusUnsuccessful = False Then
                IO.File.Delete(sFilename)
                IO.File.Move(sFilename + ".xlsx", sFilename)
            Else
                IO.File.Delete(sFilename + ".xlsx")
            End If
            Try
                Process.Start(sFilename)
            Catch ex As Exception
                MessageBox.Show(My.Resources.ExportOk & " " & sFilename, My.Resources.FileExport)
            End Try

        Catch ex As IO.IOException
            If ex.Message Like "The process cannot access the file * because it is being used by another process." Then
                Dim fileLockedEx As New ASException(String.Format(My.Resources.ApplicationCannotAccessTheFile, sFilename))
                Settings.HostingEnvironment.ErrorHandler(fileLockedEx)
            Else
                Settings.HostingEnvironment.ErrorHandler(ex)
            End If

        Catch ex As Exception
            Settings.HostingEnvironment.ErrorHandler(ex)
        Finally
            ' Runs after success or failure, so the user's filter and hidden summaries always come
            ' back even when export or file handling threw.
            Grid.FilterString = oldFilter
            For Each item As GridSummaryItem In Grid.TotalSummary
                If item.SummaryType = DevExpress.Data.SummaryItemType.Custom AndAlso ListOfSummae.ContainsKey(item.FieldName) Then
                    item.Visible = True
                End If
            Next
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the user confirms; sFilename is ByRef and changes only in that case,
    ''' so callers keep their default name on cancel.
    ''' </summary>
    Private Function ShowSaveDialog(sExportFormat As String, ByRef sFilename As String) As Boolean
        Dim dlg As New Microsoft.Win32.SaveFileDialog()
        Dim result As Boolean
        dlg.DefaultExt = sExportFormat
        dlg.Filter = "Excel Workbooks|*.xls;*.xlsx"
        dlg.AddExtension = True
        ' A non-empty idv.Name takes precedence over the passed default as the suggested file
        ' name.
        If idv.Name = "" Then
            dlg.FileName = sFilename
        Else
            dlg.FileName = idv.Name
        End If
        dlg.OverwritePrompt = True
        dlg.Title = "Save file"
        dlg.ValidateNames = True

        Dim bDialogResult = dlg.ShowDialog()

        If (bDialogResult.Value = True) Then
            sFilename = dlg.FileName
            result = True
        Else
            result = False
        End If
        Return result
    End Function

    ''' <summary>
    ''' Read through the panel, which PreviewGrid passes as report header data; PreviewGrid sets it
    ''' from the print settings on each card preview.
    ''' </summary>
    Public Property CompanyName() As String
        Get
            Return _CompanyName
        End Get
        Set(value As String)
            _CompanyName = value
        End Set
    End Property

    ''' <summary>
    ''' Card views are previewed through a PrintableControlLink over the card view itself; every
    ''' other view is previewed through CreateRep(True, True).
    ''' </summary>
    Public Sub PreviewGrid()

        If Grid.View Is xCardView Then
            Dim tmpWin As Window
            tmpWin = LayoutHelper.FindParentObject(Of Window)(Me)
            ' A generated card template is used only when idv supplies none of its own.
            If IsNothing(idv.GetCardPrintTemplate()) Then
                xCardView.PrintCardTemplate = CardDataTemplate()
            End If

            ' PrintInfo, looked up by IdvName, decides whether page numbers, company name and date
            ' appear and which orientation is used; the paper size is always A4.
            Dim pi = New PrintInfo(IdvName)
            Dim link = New PrintableControlLink(xCardView)
            link.ReportHeaderTemplate = CType(Me.Resources("ReportHeader"), DataTemplate)
            If pi.PrintPageNumbers Then link.PageFooterTemplate = CType(Me.Resources("PageFooter"), DataTemplate)
            link.ReportHeaderData = Me
            If pi.PrintCompanyName Then
                CompanyName = Settings.HostingEnvironment.BOS.CoreParams.CompanyName
            Else
                CompanyName = ""
            End If

            If pi.PrintDate Then
                link.PageFooterData = Date.Now.FormatDDMMYY()
            Else
                link.PageFooterData = ""
            End If

            ' Only the exact string "Landscape" selects landscape; any other value gives portrait.
            link.Landscape = pi.PaperOrientation = "Landscape"
            link.PaperKind = System.Drawing.Printing.PaperKind.A4
            link.ShowPrintPreview(tmpWin)
        Else
            CreateRep(True, True)
        End If
    End Sub

    ''' <summary>
    ''' Builds a print template for one card: a bordered vertical StackPanel holding a two-column
    ''' grid, with one row per visible column, showing the header caption on the left and the bound
    ''' row value on the right.
    ''' </summary>
    Private Function CardDataTemplate() As DataTemplate
        Dim _CardDataTemplate As New DataTemplate()
        Dim maxColWidth As Double = 0
        ' Card text is one point smaller than the configured font size.
        Dim _CardFontSize As Double = Settings.GetFontSize(False) - 1

        ' Starts at index 1, so the first grid column is left out of the width measurement, as it
        ' is from the rows built below.
        For i = 1 To Grid.Columns.Count - 1
            If Grid.Columns(i).Visible Then
                If maxColWidth < Grid.Columns(i).ActualWidth Then maxColWidth = Grid.Columns(i).ActualWidth
            End If
        Next
        _CardDataTemplate.DataType = idv.RowType
        'set stack panel and its properties as template root
        Dim templateRoot As New FrameworkElementFactory(GetType(StackPanel))
        templateRoot.Name = "myFactory"
        templateRoot.SetValue(StackPanel.OrientationProperty, Orientation.Vertical)
        templateRoot.SetValue(ExportSettings.TargetTypeProperty, DevExpress.Xpf.Printing.TargetType.Panel)
        templateRoot.SetValue(ExportSettings.BorderThicknessProperty, New Thickness(1))
        templateRoot.SetValue(ExportSettings.BorderColorProperty, Colors.Gray)
        templateRoot.SetValue(FrameworkElement.MarginProperty, New Thickness(0, 5, 5, 5))
        'create a grid 
        Dim panelGrid = New FrameworkElementFactory(GetType(System.Windows.Controls.Grid))
        panelGrid.SetValue(FrameworkElement.MarginProperty, New Thickness(0, 5, 0, 2))

        'set grid column definitions
        Dim cd1 = New FrameworkElementFactory(GetType(ColumnDefinition))
        cd1.SetValue(ColumnDefinition.WidthProperty, New GridLength(180))
        panelGrid.AppendChild(cd1)
        Dim cd2 = New FrameworkElementFactory(GetType(ColumnDefinition))
        cd2.SetValue(ColumnDefinition.WidthProperty, New GridLength(1, GridUnitType.Auto))
        panelGrid.AppendChild(cd2)
        templateRoot.AppendChild(panelGrid)
        'append created grid to Stack panel

        'set field template. it consists of a FieldValue and a bounded text edit.
        If maxColWidth > 200 Then
            maxColWidth -= 200
        End If
        If (maxColWidth < 120) Then
            maxColWidth = 120
        End If
        Dim _CardFontFamily As New FontFamily(Settings.GetFontFamily(False))
        Dim bToStringConverter As New BooleanToString()

        ' Columns come from xView when it has visible columns, otherwise from xTreeView.
        Dim ColumnsCount As Integer = If(xView.VisibleColumns.Count = 0, xTreeView.VisibleColumns.Count, xView.VisibleColumns.Count)
        Dim xThisView As IPanelView
        If xView.VisibleColumns.Count > 0 Then
            xThisView = xView
        Else
            xThisView = xTreeView
        End If

        ' Skips column 0 and any column named "Selected"; each other column i gets a label and a
        ' value in grid row i - 1.
        For i = 1 To ColumnsCount - 1
            If xThisView.GetVisibleColumns(i).Name <> "Selected" Then
                Dim rd1 = New FrameworkElementFactory(GetType(RowDefinition))
                rd1.SetValue(RowDefinition.HeightProperty, New GridLength(1, GridUnitType.Auto))
                panelGrid.AppendChild(rd1)
                Dim fieldName = New FrameworkElementFactory(GetType(TextEdit))
                fieldName.SetValue(FrameworkElement.MarginProperty, New Thickness(0, 1, 1, 2))
                fieldName.SetValue(TextEdit.FontFamilyProperty, _CardFontFamily)
                fieldName.SetValue(TextEdit.FontSizeProperty, _CardFontSize)
                fieldName.SetValue(TextEdit.WidthProperty, CDbl(150))
                fieldName.SetValue(TextEdit.VerticalContentAlignmentProperty, VerticalAlignment.Top)
                fieldName.SetValue(TextEdit.HorizontalAlignmentProperty, HorizontalAlignment.Stretch)
                fieldName.SetValue(TextEditBase.IsPrintingModeProperty, True)
                fieldName.SetValue(TextEdit.EditValueProperty, xThisView.GetVisibleColumns(i).HeaderCaption)
                fieldName.SetValue(System.Windows.Controls.Grid.ColumnProperty, 0)
                fieldName.SetValue(System.Windows.Controls.Grid.RowProperty, i - 1)
                fieldName.SetValue(TextEditBase.PrintTextWrappingProperty, TextWrapping.Wrap)
                panelGrid.AppendChild(fieldName)

                Dim tmpColumn As MyGridColumn = TryCast(xThisView.GetVisibleColumns(i), MyGridColumn)
                ' The path goes through "Row." because the card template's data context wraps the
                ' row object; the binding is one-way since the template only prints.
                Dim fieldValueBinding As New Binding("Row." & xThisView.GetVisibleColumns(i).FieldName)
                fieldValueBinding.Mode = BindingMode.OneWay

                fieldName = New FrameworkElementFactory(GetType(TextEdit))
                fieldName.SetValue(TextEditBase.IsReadOnlyProperty, True)
                fieldName.SetValue(TextEditBase.IsPrintingModeProperty, True)
                fieldName.SetValue(TextEdit.FontFamilyProperty, _CardFontFamily)
                fieldName.SetValue(TextEdit.WidthProperty, maxColWidth)
                fieldName.SetValue(TextEdit.HorizontalAlignmentProperty, HorizontalAlignment.Stretch)
                fieldName.SetValue(TextEdit.VerticalContentAlignmentProperty, VerticalAlignment.Top)
                fieldName.SetValue(TextEdit.MarginProperty, New Thickness(0, 1, 2, 1))

                Dim DisplayFormat As String = ""
                ' Boolean columns are turned into text by the BooleanToString converter; other
                ' columns reuse the display format of their edit settings when one is set.
                If idv.GetColumnType(tmpColumn.Name) = DataColumnType.Boolean Then
                    fieldValueBinding.Converter = bToStringConverter
                Else
                    If Not IsNothing(tmpColumn.EditSettings) Then DisplayFormat = tmpColumn.EditSettings.DisplayFormat
                End If

                fieldName.SetBinding(TextEdit.EditValueProperty, fieldValueBinding)
                If DisplayFormat <> "" Then fieldName.SetValue(TextEdit.DisplayFormatStringProperty, DisplayFormat)

                fieldName.SetValue(System.Windows.Controls.Grid.ColumnProperty, 1)
                fieldName.SetValue(System.Windows.Controls.Grid.RowProperty, i - 1)
                fieldName.SetValue(TextEditBase.PrintTextWrappingProperty, TextWrapping.Wrap)
                panelGrid.AppendChild(fieldName)
            End If
        Next

        _CardDataTemplate.VisualTree = templateRoot

        Return _CardDataTemplate
    End Function

    ''' <summary>
    ''' Sends the report from CreateRep(False, True) straight to printing; failures are shown to the
    ''' user in a message box instead of going to the hosting error handler.
    ''' </summary>
    Public Sub PrintGrid()
        Try
            DevExpress.Xpf.Printing.PrintHelper.Print(CType(CreateRep(False, True), DevExpress.XtraReports.IReport))

        Catch ex As Exception
            MessageBox.Show(My.Resources.ErrorWord & " - " & ex.Message, My.Resources.Print, MessageBoxButton.OK, MessageBoxImage.Error)

        End Try
    End Sub

    ''' <summary>
    ''' Acts only when the current view implements IPanelView, then refreshes the total summary.
    ''' </summary>
    Public Sub ExpandGroups()
        If IsNothing(Grid.View) = False AndAlso TypeOf Grid.View Is IPanelView Then
            CType(Grid.View, IPanelView).ExpandGroups()
            Grid.UpdateTotalSummary()
        End If
    End Sub

    ''' <summary>
    ''' Asking for the view's own grouping level expands every group; any other level is passed to
    ''' ExpandGroupLevel.
    ''' </summary>
    Public Sub ExpandGroupLevel(level As Integer)
        If IsNothing(Grid.View) = False AndAlso TypeOf Grid.View Is IPanelView Then
            If level = CType(Grid.View, IPanelView).GroupingLevel Then
                CType(Grid.View, IPanelView).ExpandGroups()
            Else
                CType(Grid.View, IPanelView).ExpandGroupLevel(level)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same guard as ExpandGroups; the total summary is recomputed after collapsing.
    ''' </summary>
    Public Sub CollapseGroups()
        If IsNothing(Grid.View) = False AndAlso TypeOf Grid.View Is IPanelView Then
            CType(Grid.View, IPanelView).CollapseGroups()
            Grid.UpdateTotalSummary()
        End If
    End Sub

    Public Sub ShowGroupSummaryEditor()
        xView.ShowGroupSummaryEditor()
    End Sub

    Public Sub RemoveSort()
        Grid.ClearSorting()
    End Sub

    ''' <summary>
    ''' Keeps ColSortIndex as a one-based position for columns sorted ascending or descending, so
    ''' SortIndex 0 becomes 1; unsorted columns, or a negative SortIndex, get -1.
    ''' </summary>
    Private Sub SortIndexChanged(sender As Object, args As System.EventArgs)
        Dim col = CType(sender, MyGridColumn)
        If col.SortIndex >= 0 Then
            If col.SortOrder = DevExpress.Data.ColumnSortOrder.Ascending OrElse col.SortOrder = DevExpress.Data.ColumnSortOrder.Descending Then
                col.ColSortIndex = col.SortIndex + 1
            Else
                col.ColSortIndex = -1
            End If
        Else
            col.ColSortIndex = -1
        End If
    End Sub
    Private Property ActiveTotalSummary As GridSummaryItem
        Get
            Return _ActiveTotalSummary
        End Get
        Set(value As GridSummaryItem)
            _ActiveTotalSummary = value
        End Set
    End Property

    ''' <summary>
    ''' Writes the image to a PNG file named from FileName with "Large" in front, replacing any
    ''' existing file; a Nothing source does nothing.
    ''' </summary>
    Public Sub storeImage(mySource As ImageSource, FileName As String)
        If IsNothing(mySource) Then Exit Sub

        Dim img = New Image()
        img.Source = mySource

        img.Stretch = System.Windows.Media.Stretch.None
        Using fs = New FileStream("c:\\Large" & FileName & ".png", FileMode.Create, FileAccess.Write)
            ' The source must be a BitmapImage, because the cast to BitmapImage throws for other
            ' ImageSource types before anything is encoded.
            Dim myInCache As BitmapImage = CType(mySource, BitmapImage)
            Dim encoder = New PngBitmapEncoder()
            Dim frame As BitmapFrame = BitmapFrame.Create(myInCache)
            encoder.Frames.Add(frame)
            encoder.Save(fs)
        End Using
    End Sub


End Class
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
