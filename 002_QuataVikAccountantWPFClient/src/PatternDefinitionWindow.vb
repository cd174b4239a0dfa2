' Edits a pattern definition document made of a code, a caption and a grid of pattern rows. Each
' row's cells hold debit and credit accounts, partners, optional analytics, currencies, two sum
' formulas and a comment. The base document window drives the modes: OnNew, OnEdit and OnView copy
' Doc into the controls through LoadDataToControls, FillDocument copies them back before a store,
' and AfterStore refreshes the data view panel found by dvpID. The Rows list bound to the grid is
' shared state that the adding, deleting and duplicating handlers change directly, while cell
' values are picked through a PatternAccountCellEdit dialog. Cells can refer to other rows by a
' number in parentheses, so deleting a row rewrites those numbers in the rows below it, and RowNum
' is renumbered whenever the visible row count changes.
Imports System.ComponentModel
Imports QuataVik.Core
Imports QuataVik.Core.UI

Public Class PatternDefinitionWindow
    Inherits PODocumentWindow(Of BusinessObjects.PatternDefinition)

    ''' <summary>
    ''' Holds the pattern code. Edit and view modes lock it, and Doc.Code is what
    ''' ReLoadPersistableObject and AfterStore go by.
    ''' </summary>
    Private TE_Code As TextEditExt
    Private TE_Caption As TextEditExt
    Private WithEvents RowsGrid As DocumentGridControl
    ''' <summary>
    ''' Working list the grid is bound to. LoadDataToControls fills it from Doc.Rows and
    ''' FillDocument writes it back, so the order of this list becomes the stored row order.
    ''' </summary>
    Private Property Rows As BindingList(Of BusinessObjects.EntriesEngine.PatternRow)
    Sub New()
        ' Read once per window. Any nonzero value adds analytic group 1 in ConstructUI and
        ' CorrectRowRefs, and only the value 2 adds group 2 as well.
        AnalyticsCount = Main.BOS.Params().AnalyticsCount
    End Sub
    Private AnalyticsCount As Integer

    ''' <summary>
    ''' Перезагрузка объекта
    ''' </summary>
    Protected Overrides Sub ReLoadPersistableObject()
        ' Builds a fresh object from Main.BOS by the current Doc.Code, so Doc must already be set
        ' and carry its code.
        Doc = New BusinessObjects.PatternDefinition(Main.BOS, Doc.Code)
    End Sub

    Protected Overrides ReadOnly Property Caption As String
        Get
            Return BusinessObjects.Resources.Resources.Pattern
        End Get
    End Property

    Public Overrides ReadOnly Property HelpID As String
        Get
            Return "Accounting_Lists_StandardOperations"
        End Get
    End Property

    ''' <summary>
    ''' Builds the editing surface after the base window: two text fields and the rows grid. The
    ''' grid's columns are split into ten bands, one per cell kind, and the analytic columns sit
    ''' under the partner columns inside the partner bands.
    ''' </summary>
    Protected Overrides Sub ConstructUI()
        MyBase.ConstructUI()

        TE_Code = AddStringControl(Nothing, Core.Resources.Code, True, 8, System.Windows.HorizontalAlignment.Left)
        TE_Caption = AddStringControl(Nothing, Core.Resources.Name, True, 50, System.Windows.HorizontalAlignment.Stretch)

        RowsGrid = AddGrid(Nothing, Nothing, System.Windows.HorizontalAlignment.Stretch, System.Windows.VerticalAlignment.Stretch, False)
        ' Renumbering hangs on the grid's PropertyChanged rather than on the add or delete
        ' handlers, so RowNum follows every change of the visible row count.
        AddHandler RowsGrid.Grid.PropertyChanged, AddressOf HandleRowsCountChange

        RowsGrid.IsRequired = True
        RowsGrid.Caption = BusinessObjects.Resources.Resources.Patterns

        With RowsGrid

            ' Rows exists from construction on; LoadDataToControls binds it later as ItemsSource,
            ' and the row handlers below expect it to be there.
            Rows = New BindingList(Of BusinessObjects.EntriesEngine.PatternRow)
            .ShowButtons = True
            .View.AutoWidth = True
            .View.ShowBandsPanel = False
            Dim gb As DevExpress.Xpf.Grid.GridControlBand
            Dim col As QuataVik.Core.UI.DocumentGridColumn

            gb = AddGridBand("Band1")
            ' Shows the 1-based RowNum that HandleRowsCountChange maintains; the loop further down
            ' locks this column.
            col = .AddStringColumn("RowNum", Core.Resources.RowNumber, 1, True)
            col.SetValue(DevExpress.Xpf.Grid.BandBase.GridRowProperty, 0)
            gb.Columns.Add(col)

            gb = AddGridBand("Band2")
            col = .AddDropDownColumn("EditAccountDb", Core.Resources.Debit, 13, True, DevExpress.Xpf.Editors.GlyphKind.Regular)
            ' RowsGrid_ClickDropDown picks the dialog by FieldName, so every FieldName here must
            ' stay in step with its case labels.
            col.FieldName = "SyntAccountCodeDb"
            col.SetValue(DevExpress.Xpf.Grid.BandBase.GridRowProperty, 0)
            gb.Columns.Add(col)

            gb = AddGridBand("Band3")
            col = .AddDropDownColumn("EditPartDb", Core.Resources.Partner, 12, True, DevExpress.Xpf.Editors.GlyphKind.Regular)
            col.FieldName = "PartCodeDb"
            col.SetValue(DevExpress.Xpf.Grid.BandBase.GridRowProperty, 0)
            gb.Columns.Add(col)

            If AnalyticsCount <> 0 Then
                col = .AddDropDownColumn("Analytic1CodeDb", BusinessObjects.Resources.Resources.AnalyticGroup1, 12, True, DevExpress.Xpf.Editors.GlyphKind.Regular)
                col.AllowGrouping = DevExpress.Utils.DefaultBoolean.False
                col.AllowMoving = DevExpress.Utils.DefaultBoolean.False
                col.Width = 125
                col.SetValue(DevExpress.Xpf.Grid.BandBase.GridRowProperty, 1)
                gb.Columns.Add(col)
                If AnalyticsCount = 2 Then
                    col = .AddDropDownColumn("Analytic2CodeDb", BusinessObjects.Resources.Resources.AnalyticGroup2, 12, True, DevExpress.Xpf.Editors.GlyphKind.Regular)
                    col.AllowGrouping = DevExpress.Utils.DefaultBoolean.False
                    col.AllowMoving = DevExpress.Utils.DefaultBoolean.False
                    col.Width = 125
                    col.SetValue(DevExpress.Xpf.Grid.BandBase.GridRowProperty, 2)
                    gb.Columns.Add(col)
                End If
            End If

            gb = AddGridBand("Band4")
            col = .AddDropDownColumn("CurrDb", Core.Resources.Curr, 9, True, DevExpress.Xpf.Editors.GlyphKind.Regular)
            col.FieldName = "CurrCodeDb"
            col.SetValue(DevExpress.Xpf.Grid.BandBase.GridRowProperty, 0)
            gb.Columns.Add(col)

            gb = AddGridBand("Band5")
            col = .AddDropDownColumn("EditAccountCr", Core.Resources.Credit, 13, True, DevExpress.Xpf.Editors.GlyphKind.Regular)
            col.FieldName = "SyntAccountCodeCr"
            col.SetValue(DevExpress.Xpf.Grid.BandBase.GridRowProperty, 0)
            gb.Columns.Add(col)

            gb = AddGridBand("Band6")
            col = .AddDropDownColumn("EditPartCr", Core.Resources.Partner, 12, True, DevExpress.Xpf.Editors.GlyphKind.Regular)
            col.FieldName = "PartCodeCr"
            col.SetValue(DevExpress.Xpf.Grid.BandBase.GridRowProperty, 0)
            gb.Columns.Add(col)

            ' Same analytic layout for the credit side, inside the credit partner band.
            If AnalyticsCount <> 0 Then
                col = .AddDropDownColumn("Analytic1CodeCr", BusinessObjects.Resources.Resources.AnalyticGroup1, 12, True, DevExpress.Xpf.Editors.GlyphKind.Regular)
                col.AllowGrouping = DevExpress.Utils.DefaultBoolean.False
                col.AllowMoving = DevExpress.Utils.DefaultBoolean.False
                col.Width = 125
                col.SetValue(DevExpress.Xpf.Grid.BandBase.GridRowProperty, 1)
                gb.Columns.Add(col)
                If AnalyticsCount = 2 Then
                    col = .AddDropDownColumn("Analytic2CodeCr", BusinessObjects.Resources.Resources.AnalyticGroup2, 12, True, DevExpress.Xpf.Editors.GlyphKind.Regular)
                    col.AllowGrouping = DevExpress.Utils.DefaultBoolean.False
                    col.AllowMoving = DevExpress.Utils.DefaultBoolean.False
                    col.Width = 125
                    col.SetValue(DevExpress.Xpf.Grid.BandBase.GridRowProperty, 2)
                    gb.Columns.Add(col)
                End If
            End If

            gb = AddGridBand("Band7")
            col = .AddDropDownColumn("CurrCr", Core.Resources.Curr, 9, True, DevExpress.Xpf.Editors.GlyphKind.Regular)
            col.FieldName = "CurrCodeCr"
            col.SetValue(DevExpress.Xpf.Grid.BandBase.GridRowProperty, 0)
            gb.Columns.Add(col)

            gb = AddGridBand("Band8")
            ' Sum formulas are also picked through the dropdown dialog. CorrectSumRef rewrites the
            ' row numbers inside them when a row is deleted.
            col = .AddDropDownColumn("SummaCurr", Core.Resources.SumCur, 255, True, DevExpress.Xpf.Editors.GlyphKind.Regular)
            col.FieldName = "SummCurr"
            col.SetValue(DevExpress.Xpf.Grid.BandBase.GridRowProperty, 0)
            gb.Columns.Add(col)

            gb = AddGridBand("Band9")
            col = .AddDropDownColumn("SummNCC", BusinessObjects.Resources.Resources.SumNCC, 255, True, DevExpress.Xpf.Editors.GlyphKind.Regular)
            col.FieldName = "SummNCC"
            col.SetValue(DevExpress.Xpf.Grid.BandBase.GridRowProperty, 0)
            gb.Columns.Add(col)

            gb = AddGridBand("Band10")
            col = .AddStringColumn("Comment", Core.Resources.Comment, 255, True)
            col.FieldName = "Comment"
            col.SetValue(DevExpress.Xpf.Grid.BandBase.GridRowProperty, 0)
            gb.Columns.Add(col)

            ' Columns(0) is taken to be the RowNum column added first and is always locked. The
            ' others copy RowsGrid.IsReadOnly and AllowAdd as they stand at this moment, because
            ' this loop runs only during construction.
            With .Grid
                .Columns(0).ReadOnly = True
                .Columns(0).AllowEditing = DevExpress.Utils.DefaultBoolean.False
                .Columns(0).AllowMoving = DevExpress.Utils.DefaultBoolean.False
                For i As Integer = 1 To .Columns.Count - 1
                    .Columns(i).ReadOnly = RowsGrid.IsReadOnly
                    .Columns(i).AllowEditing = If(RowsGrid.AllowAdd, DevExpress.Utils.DefaultBoolean.True, DevExpress.Utils.DefaultBoolean.False)
                    .Columns(i).AllowMoving = DevExpress.Utils.DefaultBoolean.False
                Next
            End With

        End With
        ' The key is assigned before RestoreSettings is called with 750 and 400.
        RegistryKey = "PatternDefinition"
        RestoreSettings(750, 400)

    End Sub

    ''' <summary>
    ''' The base call runs first, then whatever Doc holds is shown in the controls.
    ''' </summary>
    Protected Overrides Sub OnNew()
        MyBase.OnNew()
        LoadDataToControls()
    End Sub

    ''' <summary>
    ''' Locks the code in edit mode, since reloading and the data view update both go by Doc.Code;
    ''' focus starts on the caption.
    ''' </summary>
    Protected Overrides Sub OnEdit()
        MyBase.OnEdit()
        LoadDataToControls()
        Me.TE_Code.IsReadOnly = True
        SetFocusOnActivation = Me.TE_Caption
    End Sub

    ''' <summary>
    ''' Starts the next pattern after a save in new mode. A fresh Doc is created before the base
    ''' call, then the code field is unlocked and the caption and rows are emptied.
    ''' </summary>
    Protected Overrides Sub OnNewAfterSave()
        Doc = New BusinessObjects.PatternDefinition(Main.BOS)
        MyBase.OnNewAfterSave()
        TE_Code.IsReadOnly = False
        TE_Caption.EditValue = ""
        Rows.Clear()
    End Sub

    ''' <summary>
    ''' View mode shows the document with both fields and the grid read-only.
    ''' </summary>
    Protected Overrides Sub OnView()
        MyBase.OnView()
        LoadDataToControls()
        Me.TE_Code.IsReadOnly = True
        Me.TE_Caption.IsReadOnly = True
        Me.RowsGrid.IsReadOnly = True
    End Sub

    ''' <summary>
    ''' Empties Rows before refilling it with the items of Doc.Rows, so calling this again does not
    ''' duplicate rows. The list is rebound to the grid on every call.
    ''' </summary>
    Private Sub LoadDataToControls()
        With Doc
            TE_Code.EditValue = .Code
            TE_Caption.EditValue = .Caption
            Rows.Clear()
            For Each row As BusinessObjects.EntriesEngine.PatternRow In .Rows
                Rows.Add(row)
            Next
            RowsGrid.ItemsSource = Rows
        End With
    End Sub

    ''' <summary>
    ''' XML export is offered for every pattern.
    ''' </summary>
    Protected Overrides Function AllowExportToXml() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Runs before a store. It copies the Text of both fields into Doc and replaces Doc.Rows
    ''' entirely with Rows in their current list order. The StoreRequest is not read.
    ''' </summary>
    Protected Overrides Sub FillDocument(ByVal sr As StoreRequest)
        With Doc
            .Code = TE_Code.Text
            .Caption = TE_Caption.Text
            .Rows.Clear()
            For Each row As BusinessObjects.EntriesEngine.PatternRow In Rows
                .Rows.Add(row)
            Next
        End With
    End Sub

    ''' <summary>
    ''' After every store, looks up the data view panel registered under dvpID and updates it for
    ''' Doc.Code. When no such panel is found nothing happens, and isNewDocument is not consulted.
    ''' </summary>
    Protected Overrides Sub AfterStore(ByVal sr As StoreRequest, ByVal isNewDocument As Boolean)
        With Doc
            Dim dvp As Core.UI.DataViewPanel = Settings.HostingEnvironment().FindDataViewPanel(dvpID)
            If Not (dvp Is Nothing) Then
                dvp.Update(.Code, True)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Only "Code" and "Rows" resolve to controls; any other name, including a caption, yields
    ''' Nothing.
    ''' </summary>
    Protected Overrides Function ControlByName(name As String) As System.Windows.Controls.Control
        Select Case name
            Case "Code"
                Return TE_Code
            Case "Rows"
                Return RowsGrid
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' On a new VisibleRowCount, sets RowNum to 1..n in list order, not visible order; after
    ''' deleting the second of four rows, the remaining three get 1, 2, 3. CType requires sender to
    ''' be a GridControl, and a missing or empty list is skipped.
    ''' </summary>
    Private Sub HandleRowsCountChange(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "VisibleRowCount" Then
            Dim TempRows As BindingList(Of BusinessObjects.EntriesEngine.PatternRow)
            TempRows = TryCast(CType(sender, DevExpress.Xpf.Grid.GridControl).ItemsSource, BindingList(Of BusinessObjects.EntriesEngine.PatternRow))
            If Not IsNothing(TempRows) AndAlso TempRows.Count > 0 Then
                Dim i As Integer = 1
                For Each row As BusinessObjects.EntriesEngine.PatternRow In TempRows
                    row.RowNum = i
                    i += 1
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Accounts, currencies, SummCurr and Comment start as "?", while partners, analytics and
    ''' SummNCC keep the PatternRow defaults. The row is appended, so its index is Rows.Count - 1,
    ''' e.g. 3 when the list held three rows.
    ''' </summary>
    Private Sub RowsGrid_AddingRow(sender As Object, e As DocumentGridAddingRowEventArgs) Handles RowsGrid.AddingRow
        Dim r As BusinessObjects.EntriesEngine.PatternRow = New BusinessObjects.EntriesEngine.PatternRow
        r.SyntAccountCodeDb = "?"
        r.SyntAccountCodeCr = "?"
        r.CurrCodeDb = "?"
        r.CurrCodeCr = "?"
        r.SummCurr = "?"
        r.Comment = "?"
        Rows.Add(r)
        e.rowNumber = Rows.Count - 1
    End Sub

    ''' <summary>
    ''' Opens a PatternAccountCellEdit with the row's visible index, the current value, a cell type
    ''' chosen by column and a title built from resource strings. On acceptance the new value goes
    ''' in through SetCellValue and the row is refreshed. Every exception, including the one for an
    ''' unlisted FieldName, is passed to Settings.ErrorHandler rather than escaping.
    ''' </summary>
    Private Sub RowsGrid_ClickDropDown(sender As Object, e As DocumentGridClickDropDownEventArgs) Handles RowsGrid.ClickDropDown
        Try
            Dim cRowNum As Integer = e.rowHandle
            Dim Column As DevExpress.Xpf.Grid.GridColumn = e.column
            ' The row object is read only for the cell's current value; the new value is written
            ' through the grid.
            Dim row As BusinessObjects.EntriesEngine.PatternRow = RowsGrid.Grid.GetRow(cRowNum)
            Select Case Column.FieldName
                Case "SyntAccountCodeDb"
                    Dim form As PatternAccountCellEdit
                    form = New PatternAccountCellEdit(RowsGrid.Grid.GetRowVisibleIndexByHandle(cRowNum), row.SyntAccountCodeDb, PatternCellType.Account, Core.Resources.Account + " " + Core.Resources.Debit)
                    If form.ShowDialog() AndAlso form.DialogResult Then
                        RowsGrid.View.Grid.SetCellValue(cRowNum, Column, form.NewValue)
                        RowsGrid.Grid.RefreshRow(cRowNum)
                    End If
                Case "SyntAccountCodeCr"
                    Dim form As PatternAccountCellEdit
                    form = New PatternAccountCellEdit(RowsGrid.Grid.GetRowVisibleIndexByHandle(cRowNum), row.SyntAccountCodeCr, PatternCellType.Account, Core.Resources.Account + " " + Core.Resources.Credit)
                    If form.ShowDialog() And form.DialogResult Then
                        RowsGrid.View.Grid.SetCellValue(cRowNum, Column, form.NewValue)
                        RowsGrid.Grid.RefreshRow(cRowNum)
                    End If
                Case "CurrCodeDb"
                    Dim form As PatternAccountCellEdit
                    form = New PatternAccountCellEdit(RowsGrid.Grid.GetRowVisibleIndexByHandle(cRowNum), row.CurrCodeDb, PatternCellType.Currency, Core.Resources.Curr + " " + Core.Resources.Debit)
                    If form.ShowDialog() And form.DialogResult Then
                        RowsGrid.View.Grid.SetCellValue(cRowNum, Column, form.NewValue)
                        RowsGrid.Grid.RefreshRow(cRowNum)
                    End If
                Case "CurrCodeCr"
                    Dim form As PatternAccountCellEdit
                    form = New PatternAccountCellEdit(RowsGrid.Grid.GetRowVisibleIndexByHandle(cRowNum), row.CurrCodeCr, PatternCellType.Currency, Core.Resources.Curr + " " + Core.Resources.Credit)
                    If form.ShowDialog() And form.DialogResult Then
                        RowsGrid.View.Grid.SetCellValue(cRowNum, Column, form.NewValue)
                        RowsGrid.Grid.RefreshRow(cRowNum)
                    End If
                Case "PartCodeDb"
                    Dim form As PatternAccountCellEdit
                    form = New PatternAccountCellEdit(RowsGrid.Grid.GetRowVisibleIndexByHandle(cRowNum), row.PartCodeDb, PatternCellType.Partner, Core.Resources.Partner + " " + Core.Resources.Debit)
                    If form.ShowDialog() And form.DialogResult Then
                        RowsGrid.View.Grid.SetCellValue(cRowNum, Column, form.NewValue)
                        RowsGrid.Grid.RefreshRow(cRowNum)
                    End If
                Case "PartCodeCr"
                    Dim form As PatternAccountCellEdit
                    form = New PatternAccountCellEdit(RowsGrid.Grid.GetRowVisibleIndexByHandle(cRowNum), row.PartCodeCr, PatternCellType.Partner, Core.Resources.Partner + " " + Core.Resources.Credit)
                    If form.ShowDialog() And form.DialogResult Then
                        RowsGrid.View.Grid.SetCellValue(cRowNum, Column, form.NewValue)
                        RowsGrid.Grid.RefreshRow(cRowNum)
                    End If
                Case "Analytic1CodeDb"
                    Dim form As PatternAccountCellEdit
                    form = New PatternAccountCellEdit(RowsGrid.Grid.GetRowVisibleIndexByHandle(cRowNum), row.Analytic1CodeDb, PatternCellType.Analytic1, BusinessObjects.Resources.Resources.AnalyticGroup1 + " " + Core.Resources.Debit)
                    If form.ShowDialog() And form.DialogResult Then
                        RowsGrid.View.Grid.SetCellValue(cRowNum, Column, form.NewValue)
                        RowsGrid.Grid.RefreshRow(cRowNum)
                    End If
                Case "Analytic2CodeDb"
                    Dim form As PatternAccountCellEdit
                    form = New PatternAccountCellEdit(RowsGrid.Grid.GetRowVisibleIndexByHandle(cRowNum), row.Analytic2CodeDb, PatternCellType.Analytic2, BusinessObjects.Resources.Resources.AnalyticGroup2 + " " + Core.Resources.Debit)
                    If form.ShowDialog() And form.DialogResult Then
                        RowsGrid.View.Grid.SetCellValue(cRowNum, Column, form.NewValue)
                        RowsGrid.Grid.RefreshRow(cRowNum)
                    End If
                Case "Analytic1CodeCr"
                    Dim form As PatternAccountCellEdit
                    form = New PatternAccountCellEdit(RowsGrid.Grid.GetRowVisibleIndexByHandle(cRowNum), row.Analytic1CodeCr, PatternCellType.Analytic1, BusinessObjects.Resources.Resources.AnalyticGroup1 + " " + Core.Resources.Credit)
                    If form.ShowDialog() And form.DialogResult Then
                        RowsGrid.View.Grid.SetCellValue(cRowNum, Column, form.NewValue)
                        RowsGrid.Grid.RefreshRow(cRowNum)
                    End If
                Case "Analytic2CodeCr"
                    Dim form As PatternAccountCellEdit
                    form = New PatternAccountCellEdit(RowsGrid.Grid.GetRowVisibleIndexByHandle(cRowNum), row.Analytic2CodeCr, PatternCellType.Analytic2, BusinessObjects.Resources.Resources.AnalyticGroup2 + " " + Core.Resources.Credit)
                    If form.ShowDialog() And form.DialogResult Then
                        RowsGrid.View.Grid.SetCellValue(cRowNum, Column, form.NewValue)
                        RowsGrid.Grid.RefreshRow(cRowNum)
                    End If
                ' Both sum columns use their own cell types, Summa and SummaNC, and a plain title
                ' without a debit or credit suffix.
                Case "SummCurr"
                    Dim form As PatternAccountCellEdit
                    form = New PatternAccountCellEdit(RowsGrid.Grid.GetRowVisibleIndexByHandle(cRowNum), row.SummCurr, PatternCellType.Summa, Core.Resources.Summa)
                    If form.ShowDialog() And form.DialogResult Then
                        RowsGrid.View.Grid.SetCellValue(cRowNum, Column, form.NewValue)
                        RowsGrid.Grid.RefreshRow(cRowNum)
                    End If
                Case "SummNCC"
                    Dim form As PatternAccountCellEdit
                    form = New PatternAccountCellEdit(RowsGrid.Grid.GetRowVisibleIndexByHandle(cRowNum), row.SummNCC, PatternCellType.SummaNC, BusinessObjects.Resources.Resources.SumNCC)
                    If form.ShowDialog() And form.DialogResult Then
                        RowsGrid.View.Grid.SetCellValue(cRowNum, Column, form.NewValue)
                        RowsGrid.Grid.RefreshRow(cRowNum)
                    End If
                ' A dropdown in any column not listed above ends here and is reported by the Catch
                ' below.
                Case Else
                    Throw New NotImplementedException
            End Select
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The loop expects the deleted row still to be in Rows and uses its visible index as a list
    ''' index, which holds while grid order equals list order. With 5 rows and the third deleted,
    ''' rows 4 and 5 are corrected with index 2: their "(3)" references are cleared and "(4)"
    ''' becomes "(3)". Rows above the deleted one are not touched.
    ''' </summary>
    Private Sub RowsGrid_DeletingRow(sender As Object, e As DocumentGridDeletingRowEventArgs) Handles RowsGrid.DeletingRow
        Dim cRowNum As Integer = e.rowHandle
        Dim RowNum As Integer = RowsGrid.Grid.GetRowVisibleIndexByHandle(cRowNum)
        Dim idx As Integer = RowNum + 1
        For i As Integer = idx To Rows.Count - 1
            CorrectRowRefs(Rows(i), RowNum, Rows.Count, "Delete")
        Next
    End Sub

    ''' <summary>
    ''' Appends a clone of the row at the handle's visible index to the end of Rows, and the event
    ''' is told RowNum + 1. CorrectRowRefs is not called, so references inside the clone stay as
    ''' copied.
    ''' </summary>
    Private Sub RowsGrid_DublicatingRow(sender As Object, e As DocumentGridDublicatingRowEventArgs) Handles RowsGrid.DublicatingRow
        Dim cRowNum As Integer = e.rowHandle
        Dim RowNum As Integer = RowsGrid.Grid.GetRowVisibleIndexByHandle(cRowNum)
        Dim row As BusinessObjects.EntriesEngine.PatternRow = Rows(RowNum).Clone
        Rows.Add(row)
        e.newRowNumber = RowNum + 1
    End Sub


    ''' <summary>
    ''' Rewrites every row reference in one row for a removal at the given 0-based index.
    ''' Single-reference cells go through CorrectRef, and both sum formulas go through CorrectSumRef
    ''' as type Summa. Analytic cells are handled only when their group is configured, and Comment
    ''' is left alone.
    ''' </summary>
    Private Sub CorrectRowRefs(row As BusinessObjects.EntriesEngine.PatternRow, index As Integer, count As Integer, Direction As String)
        With row
            .SyntAccountCodeDb = CorrectRef(.SyntAccountCodeDb, PatternCellType.Account, index, Direction)
            .SyntAccountCodeCr = CorrectRef(.SyntAccountCodeCr, PatternCellType.Account, index, Direction)
            .PartCodeDb = CorrectRef(.PartCodeDb, PatternCellType.Partner, index, Direction)
            If AnalyticsCount <> 0 Then
                .Analytic1CodeDb = CorrectRef(.Analytic1CodeDb, PatternCellType.Analytic1, index, Direction)
                .Analytic1CodeCr = CorrectRef(.Analytic1CodeCr, PatternCellType.Analytic1, index, Direction)
                If AnalyticsCount = 2 Then
                    .Analytic2CodeDb = CorrectRef(.Analytic2CodeDb, PatternCellType.Analytic2, index, Direction)
                    .Analytic2CodeCr = CorrectRef(.Analytic2CodeCr, PatternCellType.Analytic2, index, Direction)
                End If
            End If

            .PartCodeCr = CorrectRef(.PartCodeCr, PatternCellType.Partner, index, Direction)
            .CurrCodeDb = CorrectRef(.CurrCodeDb, PatternCellType.Currency, index, Direction)
            .CurrCodeCr = CorrectRef(.CurrCodeCr, PatternCellType.Currency, index, Direction)
            .SummNCC = CorrectSumRef(.SummNCC, PatternCellType.Summa, index, count, Direction)
            .SummCurr = CorrectSumRef(.SummCurr, PatternCellType.Summa, index, count, Direction)
        End With
    End Sub

    ''' <summary>
    ''' Fixes one single-reference cell such as "DB(4)". Nothing gives "", a value without "(" comes
    ''' back as is, and the prefix must fit the cell type case-insensitively (DB/CR, PRDB/PRCR,
    ''' CURDB/CURCR, or AN1/AN2 with DB/CR); anything else comes back unchanged.
    ''' </summary>
    Private Function CorrectRef(p1 As String, patType As PatternCellType, CurrentIndex As Integer, Direction As String) As String
        If IsNothing(p1) Then Return ""
        If Not p1.ToString.Contains("(") Then Return p1
        Dim str As String = p1.Trim.Replace(" ", "")
        ' Turns the 0-based grid index into the 1-based number used inside references.
        CurrentIndex += 1

        Dim isMatch As Boolean = False
        Select Case patType
            Case PatternCellType.Account
                If System.Text.RegularExpressions.Regex.IsMatch(str, "^DB\([0-9]+\)$", System.Text.RegularExpressions.RegexOptions.IgnoreCase) OrElse
                System.Text.RegularExpressions.Regex.IsMatch(str, "^CR\([0-9]+\)$", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                    isMatch = True
                End If

            Case PatternCellType.Partner
                If System.Text.RegularExpressions.Regex.IsMatch(str, "^PRDB\([0-9]+\)$", System.Text.RegularExpressions.RegexOptions.IgnoreCase) OrElse
              System.Text.RegularExpressions.Regex.IsMatch(str, "^PRCR\([0-9]+\)$", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                    isMatch = True
                End If

            Case PatternCellType.Currency
                If System.Text.RegularExpressions.Regex.IsMatch(str, "^CURDB\([0-9]+\)$", System.Text.RegularExpressions.RegexOptions.IgnoreCase) OrElse
                    System.Text.RegularExpressions.Regex.IsMatch(str, "^CURCR\([0-9]+\)$", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                    isMatch = True
                End If

            Case PatternCellType.Analytic1, PatternCellType.Analytic2
                If System.Text.RegularExpressions.Regex.IsMatch(p1, "^AN[1-2]DB\([0-9]+\)$", System.Text.RegularExpressions.RegexOptions.IgnoreCase) OrElse
                    System.Text.RegularExpressions.Regex.IsMatch(p1, "^AN[1-2]CR\([0-9]+\)$", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                    isMatch = True
                End If
        End Select
        If isMatch Then
            ' Only the number inside the parentheses is read as the row number.
            Dim i As Integer = CInt(System.Text.RegularExpressions.Regex.Match(str, "\(([0-9]+)\)").Groups(1).Value)
            ' Deleting row 2 (CurrentIndex 2) turns "CR(2)" into "", "DB(5)" into "DB(4)" and
            ' leaves "DB(1)" as is. Any Direction other than "Delete" instead adds one to numbers
            ' above CurrentIndex, and a changed value comes back without spaces.
            If i = CurrentIndex AndAlso Direction = "Delete" Then
                Return ""
            ElseIf i > CurrentIndex Then
                If Direction = "Delete" Then Return Replace(str, "(" & i.ToString & ")", "(" & (i - 1).ToString & ")")
                Return Replace(str, "(" & i.ToString & ")", "(" & (i + 1).ToString & ")")
            End If
        End If
        Return p1
    End Function

    ''' <summary>
    ''' Rewrites row numbers inside a sum formula. Only PatternCellType.Summa is processed, other
    ''' types return unchanged, and a blank value gives "". The formula is upper-cased and stripped
    ''' of spaces, then each number in the affected range gets its own pass, and each pass works on
    ''' the previous pass's output.
    ''' </summary>
    Private Function CorrectSumRef(CurrentValue As String, patType As PatternCellType, CurrentIndex As Integer, RowCount As Integer, Optional Mode As String = "Delete") As String
        If IsNothing(CurrentValue) OrElse CurrentValue.Trim = "" Then Return ""

        Dim str As String = CurrentValue.Trim.Replace(" ", "")
        CurrentIndex += 1
        Select Case patType
            Case PatternCellType.Summa
                Dim out As String = ""
                str = str.ToUpper
                Dim Delete As Boolean = False
                Dim sl As List(Of String) = New List(Of String)
                sl.Add("DB\(")
                sl.Add("CR\(")
                sl.Add("PRDB\(")
                sl.Add("PRCR\(")
                sl.Add("CURDB\(")
                sl.Add("CURCR\(")
                sl.Add("SUMMA\(")
                sl.Add("SUMMANC\(")
                sl.Add("ROE\(")
                sl.Add("SUMROE\(")

                If str <> "" Then
                    out = ""
                    ' Delete mode goes upward from the removed row to RowCount, so "(k+1)" becomes
                    ' "(k)" only after "(k)" itself was handled. Any other mode goes from RowCount
                    ' - 1 down to CurrentIndex, so no raised number is met again.
                    For i As Integer = CurrentIndex To RowCount - If(Mode = "Delete", 0, 1)
                        ' Feeds the previous pass's result in as this pass's input.
                        If out <> "" Then
                            str = out
                            out = ""
                        End If
                        Dim pattern As String = ""
                        If Mode = "Delete" Then
                            pattern = "\(" & i & "\)"
                        Else
                            pattern = "\(" & RowCount + CurrentIndex - 1 - i & "\)"
                        End If
                        Dim r = New System.Text.RegularExpressions.Regex(pattern)
                        Dim oldpos As Integer = 0
                        Dim m As System.Text.RegularExpressions.Match
                        Dim b As System.Text.RegularExpressions.Match
                        Dim pattern0 As String = "\w+"
                        ' Word tokens of the formula. A "(n)" counts as a row reference only when
                        ' some token ends exactly where its parenthesis begins, as in "ROE(3)".
                        Dim mtam As System.Text.RegularExpressions.MatchCollection = System.Text.RegularExpressions.Regex.Matches(str, pattern0)
                        m = r.Match(str)
                        ' A "(n)" at position 0 has no name before it, so the formula is copied
                        ' unchanged for this number.
                        If m.Success AndAlso m.Index > 0 Then
                            b = Nothing
                            While m.Success
                                Delete = False
                                For Each mf As System.Text.RegularExpressions.Match In mtam
                                    If mf.Index + mf.Length = m.Index Then
                                        Delete = True
                                        b = mf
                                        Exit For
                                    End If
                                Next
                                ' Text between matches is copied first. A referenced number above
                                ' the deleted row is lowered by one, and a reference to the
                                ' deleted row itself is replaced, name included, by 0.
                                out &= str.Substring(oldpos, m.Index - oldpos)
                                If Delete Then
                                    If Mode = "Delete" Then
                                        oldpos = m.Index + m.Length
                                        If i - CurrentIndex > 0 Then
                                            out &= "(" & i - 1 & ")"
                                        ElseIf out.Length = b.Length Then
                                            out = "0"
                                        Else
                                            out = out.Substring(0, out.Length - b.Length)
                                            out &= "0"
                                        End If
                                    Else
                                        ' Outside delete mode the number is written one higher,
                                        ' since the pattern number is RowCount + CurrentIndex - 1
                                        ' - i.
                                        out &= "(" & RowCount + CurrentIndex - i & ")"
                                        oldpos = m.Index + m.Length
                                    End If
                                Else
                                    ' A "(n)" with no word right before it, for example after "+",
                                    ' is kept as is.
                                    out &= m.Value
                                    oldpos = m.Index + m.Length
                                End If
                                m = m.NextMatch
                            End While
                            ' Copies whatever follows the last match.
                            If str.Length - oldpos > 0 Then
                                out &= str.Substring(oldpos, str.Length - oldpos)
                            End If
                        Else
                            out = str
                        End If
                    Next
                Else
                    out = str
                End If
                Return Replace(out.Trim, " ", "")
            Case Else
                Return CurrentValue
        End Select
    End Function

    ''' <summary>
    ''' Creates a visible band named propertyName and adds it to the grid, so RowsGrid must exist
    ''' first. Callers pass no caption, so band headers stay empty, and ConstructUI hides the bands
    ''' panel.
    ''' </summary>
    Private Function AddGridBand(ByVal propertyName As String, Optional ByVal Caption As String = "") As DevExpress.Xpf.Grid.GridControlBand
        Dim gb As DevExpress.Xpf.Grid.GridControlBand = New DevExpress.Xpf.Grid.GridControlBand
        With gb
            .Name = propertyName
            .Header = Caption
            .Visible = True
        End With
        RowsGrid.View.Grid.Bands.Add(gb)
        Return gb
    End Function

End Class
