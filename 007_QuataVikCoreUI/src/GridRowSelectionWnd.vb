' Implements a dialog where the user sets one condition per visible column of a DataViewPanel's
' grid; the dialog turns those conditions into a DevExpress CriteriaOperator. ConstructUI must run
' first. It stores the panel, builds the option checkboxes and the conditions grid, loads that
' grid's rows from SelectByConditionGridSource, and attaches the editor events. While the user
' edits, the event handlers keep the second-value column visible only while some row uses a
' between operation. They also fill the value drop-downs with the distinct values of the matching
' source column. GenerateFilterString2 then turns each active row into criteria text, parses it,
' joins the results with AND, and returns the checkbox states through its ByRef arguments.
Imports System.Text
Imports QuataVik.Core.Utilities
Imports DevExpress.Data.Filtering
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.LayoutControl
Imports System.Windows.Controls

Public Class GridRowSelectionWnd
    Inherits DialogWindow

    ''' <summary>
    ''' Builds one condition row for each visible source column except the one named "Selected", in
    ''' column order. When OldCondition has a row with the same ColCode and a non-empty
    ''' OperationString, that row's operation and both values are copied in, and only the first such
    ''' match is used. ContainsBetween is ByRef, so it is reset here and then set when any restored
    ''' operation is Between or NotBetween; the caller uses it to decide whether the second-value
    ''' column starts visible.
    ''' </summary>
    Private Function SelectByConditionGridSource(grd As GridControl, Optional OldCondition As List(Of SelectByConditionGridRow) = Nothing, Optional ByRef ContainsBetween As Boolean = False) As List(Of SelectByConditionGridRow)
        Dim myC As New List(Of SelectByConditionGridRow)
        ContainsBetween = False
        For i = 0 To grd.Columns.Count - 1
            If grd.Columns(i).Visible AndAlso grd.Columns(i).Name <> "Selected" Then
                ' The column type comes from MyDvp, so MyDvp must be assigned before this runs;
                ' ConstructUI does that before it binds the rows. ColCode holds the source
                ' column's Name, which later serves as the key into DataViewGrid.Columns.
                Dim sgr = New SelectByConditionGridRow(grd.Columns(i).Header.ToString(), grd.Columns(i).Name, "", "", "", MyDvp.GetColumntype(grd.Columns(i).Name)) With {
                    .ColName = grd.Columns(i).Header.ToString(),
                    .ColCode = grd.Columns(i).Name
                }
                If Not IsNothing(OldCondition) Then
                    For Each item In OldCondition
                        If item.ColCode = sgr.ColCode AndAlso item.OperationString <> "" Then
                            sgr.OperationString = item.OperationString
                            ' mOperation is read right after OperationString is assigned, so this
                            ' check sees the restored operation.
                            If sgr.mOperation = SelectCompareOperations.Between Or sgr.mOperation = SelectCompareOperations.NotBetween Then
                                ContainsBetween = True
                            End If
                            sgr.ColValue1 = item.ColValue1
                            sgr.ColValue2 = item.ColValue2
                            Exit For
                        End If
                    Next
                End If

                myC.Add(sgr)
            End If
        Next

        Return myC
    End Function

    ''' <summary>
    ''' The source grid: its columns and cell values supply the column list and the drop-down
    ''' values.
    ''' </summary>
    Private WithEvents DataViewGrid  As GridControl
    Private WithEvents MyDvp As DataViewPanel
    ''' <summary>
    ''' The editable grid of condition rows; its ItemsSource is the List(Of
    ''' SelectByConditionGridRow) returned by SelectByConditionGridSource.
    ''' </summary>
    Private WithEvents DialogGrid As DocumentGridControl
    ''' <summary>
    ''' Builds the whole dialog. When isSelectMode is False, the title changes and PreserveSelection
    ''' is forced on and hidden, so deselecting always keeps the existing selection. OldCondition
    ''' restores earlier choices row by row, matched on ColCode.
    ''' </summary>
    Public Sub ConstructUI(dvp As DataViewPanel, Optional OldCondition As List(Of SelectByConditionGridRow) = Nothing, Optional isSelectMode As Boolean = True)
        If isSelectMode Then
            Me.Title = Core.Resources.SelectByCondition
        Else
            Me.Title = Core.Resources.UnSelectByCondition
        End If

        MyDvp = dvp
        Dim lrgMain = AddHorizontalLayoutGroup(Nothing, LayoutGroupView.Group, "")
        Dim lgr1 = AddVerticalLayoutGroup(lrgMain, LayoutGroupView.Group, "")
        lgr1.HorizontalAlignment = Windows.HorizontalAlignment.Stretch

        ' The keys "PreserveSelection" and "CaseInSensitive" are read back by name in
        ' GenerateFilterString2 through Me(...), so renaming either key here breaks that lookup.
        Dim res = AddBooleanControl(lgr1, "PreserveSelection", Core.Resources.PreserveSelection, False, False)
        If Not isSelectMode Then
            res.Visibility = Windows.Visibility.Collapsed
            res.IsChecked = True
            ' Collapsing only the checkbox would leave its surrounding layout item and caption on
            ' screen, so the parent is collapsed as well; the cast assumes that parent is a
            ' LayoutItemWithRequired.
            CType(res.Parent, LayoutItemWithRequired).Visibility = Windows.Visibility.Collapsed
        End If
        AddBooleanControl(lgr1, "CaseInSensitive", Core.Resources.IgnoreCase, False, False).IsChecked = True

        Dim lgr2 = AddVerticalLayoutGroup(lrgMain, LayoutGroupView.Group, "")
        lgr2.HorizontalAlignment = Windows.HorizontalAlignment.Right
        Dim btnClear As New Button
        btnClear.Height = 20
        btnClear.HorizontalAlignment = Windows.HorizontalAlignment.Right
        btnClear.Content = Core.Resources.ClearWord
        ' ClearFilter resets the operation and both values of every row, so all conditions are
        ' dropped at once.
        AddHandler btnClear.Click, AddressOf ClearFilter
        lgr2.Children.Add(btnClear)


        AddLine()

        ' The column Names set below ("Operation", "ColValue1", "ColValue2") are compared as
        ' strings in the editor handlers, while the FieldNames bind to properties of
        ' SelectByConditionGridRow. The Operation column is named "Operation" but bound to
        ' "OperationString", and cell reads and writes use the FieldName.
        DialogGrid = AddGridControl("Columns")
        DataViewGrid = dvp.Grid
        DialogGrid.ShowButtons = False
        DialogGrid.AllowAdd = False
        DialogGrid.AllowDelete = False
        DialogGrid.AllowDublicate = False
        Dim cl = DialogGrid.AddStringColumn("ColCode", Core.Resources.Column, 8, True)
        cl.FieldName = "ColCode"
        cl.Visible = False
        cl.ReadOnly = True
        cl.AllowMoving = DevExpress.Utils.DefaultBoolean.False
        cl = DialogGrid.AddStringColumn("ColName", Core.Resources.Column, 10, True)
        cl.FieldName = "ColName"
        cl.Visible = True
        cl.ReadOnly = True
        cl.AllowMoving = DevExpress.Utils.DefaultBoolean.False
        cl = DialogGrid.AddStringColumn("Operation", Core.Resources.Operation, 12, True)
        cl.FieldName = "OperationString"
        Dim es As New DevExpress.Xpf.Editors.Settings.ComboBoxEditSettings()
        cl.EditSettings = es
        ' The combo offers the keys of GetCompareOperations, so the stored OperationString is the
        ' display text (a symbol or a localized phrase). The row turns that text back into an
        ' operation through mOperation.
        es.ItemsSource = PrepareOperationsList()
        ' CellValueChanging shows or hides the second-value column as the operation changes, and
        ' CellValueChanged commits picks in the other columns immediately.
        AddHandler (DialogGrid.View).CellValueChanging, AddressOf ViewCellValueChanging
        AddHandler (DialogGrid.View).CellValueChanged, AddressOf ViewCellValueChanged
        cl.AllowMoving = DevExpress.Utils.DefaultBoolean.False
        cl.ReadOnly = False
        cl = DialogGrid.AddStringColumn("ColValue1", Core.Resources.Value, 10, True)
        cl.FieldName = "ColValue1"
        ' The value combos start empty and are filled each time an editor opens in
        ' SelectRowsShowEditor, so they reflect the source rows at that moment.
        cl.EditSettings = New DevExpress.Xpf.Editors.Settings.ComboBoxEditSettings()
        cl.AllowMoving = DevExpress.Utils.DefaultBoolean.False
        cl = DialogGrid.AddStringColumn("ColValue2", Core.Resources.Value, 10, True)
        cl.FieldName = "ColValue2"
        cl.EditSettings = New DevExpress.Xpf.Editors.Settings.ComboBoxEditSettings()
        cl.AllowMoving = DevExpress.Utils.DefaultBoolean.False
        ' cl now refers to the ColValue2 column. It starts hidden and is shown only when restored
        ' conditions include Between or NotBetween.
        cl.Visible = False
        Dim ContainsBetween As Boolean = False
        DialogGrid.ItemsSource = SelectByConditionGridSource(dvp.Grid, OldCondition, ContainsBetween)
        If ContainsBetween Then
            cl.Visible = True
        End If
        ' ShowingEditor blocks value cells that the row's operation does not use and loads the
        ' distinct values for the others.
        AddHandler (DialogGrid.View).ShowingEditor, AddressOf SelectRowsShowEditor

        MinHeight = 400
        ' The dialog may grow to 100 units less than the host's height. If the host is 100 units
        ' tall or less, for example at 80, the limit falls back to 400, equal to MinHeight.
        If Settings.HostingEnvironment.ActualHeight - 100 > 0 Then
            MaxHeight = Settings.HostingEnvironment.ActualHeight - 100
        Else
            MaxHeight = 400
        End If
    End Sub

    ''' <summary>
    ''' For every column except Operation, the edit is committed and the editor closed as soon as a
    ''' value is picked. The Operation cell is left in edit mode, and its changes are handled in
    ''' ViewCellValueChanging.
    ''' </summary>
    Private Sub ViewCellValueChanged(sender As Object, e As DevExpress.Xpf.Grid.CellValueChangedEventArgs)
        Dim view = CType(sender, TableView)
        If view.Grid.CurrentColumn.Name <> "Operation" Then
            view.CommitEditing()
            view.HideEditor()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Runs before a cell editor opens. For value columns, editing is cancelled when the row's
    ''' operation does not use that value and the cell is still empty. That covers ColValue2 outside
    ''' Between and NotBetween, and both values for the blank and not-blank checks. A cell that
    ''' already holds text stays editable so it can be corrected. For example, with "=" and an empty
    ''' ColValue2 the editor never opens.
    ''' </summary>
    Public Sub SelectRowsShowEditor(sender As Object, e As DevExpress.Xpf.Grid.ShowingEditorEventArgs)
        Dim row As SelectByConditionGridRow = CType(DialogGrid.Grid.GetRow(e.RowHandle), SelectByConditionGridRow)

        Dim ColCode = row.ColCode
        ' This is the source column whose Name equals the row's ColCode; it supplies the values
        ' offered in the drop-down.
        Dim orcol = DataViewGrid.Columns(ColCode)

        Dim cur = CType(sender, TableView).Grid.CurrentColumn
        If cur.Name = "ColValue1" Or cur.Name = "ColValue2" Then
            Dim op = row.mOperation
            If cur.Name = "ColValue2" AndAlso op <> SelectCompareOperations.Between AndAlso op <> SelectCompareOperations.NotBetween AndAlso CStr(DialogGrid.Grid.GetCellValue(e.RowHandle, "ColValue2")) = "" Then
                e.Cancel = True
                Return
            ElseIf cur.Name = "ColValue1" AndAlso (op = SelectCompareOperations.ValueIsNullOrEmpty Or op = SelectCompareOperations.ValueIsNotNullAndNotEmpty) AndAlso CStr(DialogGrid.Grid.GetCellValue(e.RowHandle, "ColValue1")) = "" Then
                e.Cancel = True
                Return
            ElseIf cur.Name = "ColValue2" AndAlso (op = SelectCompareOperations.ValueIsNullOrEmpty Or op = SelectCompareOperations.ValueIsNotNullAndNotEmpty) AndAlso CStr(DialogGrid.Grid.GetCellValue(e.RowHandle, "ColValue2")) = "" Then
                e.Cancel = True
                Return
            End If
            ' Only combo editors are filled; other editor settings are left as they are.
            Dim cmbs As DevExpress.Xpf.Editors.Settings.ComboBoxEditSettings = TryCast(cur.EditSettings, DevExpress.Xpf.Editors.Settings.ComboBoxEditSettings)
            If Not IsNothing(cmbs) Then
                ' The list follows the sorted order of the raw keys and holds their display
                ' strings, so it is rebuilt on every editor open.
                Dim dct As SortedDictionary(Of Object, String) = GetUniqueValues(DataViewGrid, orcol)
                Dim o As New List(Of String)
                For Each itm In dct.Values
                    o.Add(itm)
                Next
                cmbs.ItemsSource = o
            End If

        End If
    End Sub
    ''' <summary>
    ''' Returns the keys of the shared operations dictionary as the combo's items. The empty key
    ''' maps to NoOperation, so choosing it turns the row off.
    ''' </summary>
    Private Function PrepareOperationsList() As List(Of String)
        Dim dct = GetCompareOperations()
        Dim res As New List(Of String)
        For Each item In dct.Keys
            res.Add(item)
        Next
        Return res
    End Function
    ''' <summary>
    ''' A shared cache that GetCompareOperations fills on its first call. Localized names are read
    ''' from the localizer active at that moment and kept for all later dialogs.
    ''' </summary>
    Private Shared dct As Dictionary(Of String, SelectCompareOperations)
    ''' <summary>
    ''' Maps each display text to its operation. Plain comparisons use fixed symbols, and the other
    ''' operations use DevExpress's localized filter names. The same texts are compared in
    ''' ViewCellValueChanging when deciding whether a row uses a between operation.
    ''' </summary>
    Public Shared Function GetCompareOperations() As Dictionary(Of String, SelectCompareOperations)

        If Not IsNothing(dct) Then
            Return dct
        End If
        dct = New Dictionary(Of String, SelectCompareOperations)
        Dim l = DevExpress.Xpf.Editors.EditorLocalizer.Active
        With dct
            .Add("", SelectCompareOperations.NoOperation)
            .Add("=", SelectCompareOperations.Equal)
            .Add("<>", SelectCompareOperations.NotEqual)
            .Add(">", SelectCompareOperations.Greater)
            .Add(">=", SelectCompareOperations.GreaterE)
            .Add("<", SelectCompareOperations.Less)
            .Add("<=", SelectCompareOperations.LessE)
            .Add(l.GetLocalizedString(DevExpress.Xpf.Editors.EditorStringId.NumericFilterBarBetweenCriteriaName), SelectCompareOperations.Between)
            .Add(l.GetLocalizedString(DevExpress.Xpf.Editors.EditorStringId.NumericFilterBarNotBetweenCriteriaName), SelectCompareOperations.NotBetween)
            .Add(l.GetLocalizedString(DevExpress.Xpf.Editors.EditorStringId.TextFilterBarStartsWithCriteriaName), SelectCompareOperations.StartsWith)
            .Add(l.GetLocalizedString(DevExpress.Xpf.Editors.EditorStringId.TextFilterBarEndsWithCriteriaName), SelectCompareOperations.EndsWith)
            .Add(l.GetLocalizedString(DevExpress.Xpf.Editors.EditorStringId.TextFilterLikeMaskCriteriaName), SelectCompareOperations.LikeMask)
            .Add(l.GetLocalizedString(DevExpress.Xpf.Editors.EditorStringId.TextFilterNotLikeMaskCriteriaName), SelectCompareOperations.NotLikeMask)
            .Add(l.GetLocalizedString(DevExpress.Xpf.Editors.EditorStringId.FilterControlInOperator), SelectCompareOperations.InOperator)
            .Add(l.GetLocalizedString(DevExpress.Xpf.Editors.EditorStringId.FilterControlNotInOperator), SelectCompareOperations.NotIn)
            .Add(l.GetLocalizedString(DevExpress.Xpf.Editors.EditorStringId.BlankFilterBarIsBlankCriteriaName), SelectCompareOperations.ValueIsNullOrEmpty)
            .Add(l.GetLocalizedString(DevExpress.Xpf.Editors.EditorStringId.BlankFilterBarIsntBlankCriteriaName), SelectCompareOperations.ValueIsNotNullAndNotEmpty)
        End With
        Return dct
    End Function

    ''' <summary>
    ''' Collects the distinct non-null values of one column across the visible rows of grd, so rows
    ''' hidden by filtering are not included. The first occurrence of each value is kept. The
    ''' display text uses the column's DisplayFormat when one is set, and ToString otherwise. Values
    ''' 3, 1, 3 give the keys 1 and 3, in that sorted order.
    ''' </summary>
    Public Shared Function GetUniqueValues(grd As GridControl, columnBase As ColumnBase) As SortedDictionary(Of Object, String)
        Dim res As SortedDictionary(Of Object, String) = New SortedDictionary(Of Object, String)()
        Dim ed As DevExpress.Xpf.Editors.Settings.BaseEditSettings = columnBase.EditSettings
        For i As Integer = 0 To grd.VisibleRowCount - 1
            Dim rowIndex As Integer = grd.GetRowHandleByVisibleIndex(i)
            ' Negative handles belong to group rows in DevExpress grids and carry no cell value,
            ' so they are skipped.
            If rowIndex >= 0 Then
                Dim ObjectValue As Object = grd.GetCellValue(rowIndex, columnBase.Name)
                If Not IsNothing(ObjectValue) AndAlso Not res.ContainsKey(ObjectValue) Then
                    If Not IsNothing(ed) AndAlso Not IsNothing(ed.DisplayFormat) AndAlso ed.DisplayFormat <> "" Then
                        res.Add(ObjectValue, String.Format(ed.DisplayFormat, ObjectValue))
                    Else
                        res.Add(ObjectValue, ObjectValue.ToString())
                    End If
                End If
            End If
        Next
        Return res
    End Function
    ''' <summary>
    ''' Turns user text into a literal for criteria text, based on the column type. The marker
    ''' "EMPTY" returns "Nothing" for non-string types and "" for strings, and the blank checks rely
    ''' on that difference. Text that cannot be converted makes the CInt, CDec, CDate or CBool
    ''' conversion throw.
    ''' </summary>
    Private Function ExpressionValue(FormattedValue As String, ColName As String, ColType As DataColumnType) As String
        Select Case ColType
            Case Is = DataColumnType.Integer
                If FormattedValue = "EMPTY" Then
                    Return "Nothing"
                Else
                    Return CInt(FormattedValue)
                End If
            Case Is = DataColumnType.Decimal
                If FormattedValue = "EMPTY" Then
                    Return "Nothing"
                Else
                    ' Invariant formatting always writes a '.' decimal point, so criteria parsing
                    ' does not depend on the user's culture; "1,5" read in a comma culture becomes
                    ' 1.5.
                    Return CDec(FormattedValue).ToString(System.Globalization.CultureInfo.InvariantCulture)
                End If
            Case Is = DataColumnType.Date
                If FormattedValue = "EMPTY" Then
                    Return "Nothing"
                Else
                    ' A date becomes an invariant short date wrapped in #, the date literal form
                    ' of criteria text.
                    Return "#" & CDate(FormattedValue).ToString("d", System.Globalization.DateTimeFormatInfo.InvariantInfo) & "#"
                End If
            Case Is = DataColumnType.Boolean
                If FormattedValue = "EMPTY" Then
                    Return "Nothing"
                Else
                    Return CBool(FormattedValue)
                End If
            Case Else 'String
                If FormattedValue = "EMPTY" Then
                    Return ""
                Else
                    ' Single quotes are doubled before the value is quoted, so O'Neil becomes
                    ' 'O''Neil' and the parsed string is not cut short.
                    FormattedValue = Replace(FormattedValue, "'", "''")
                    Return "'" & FormattedValue & "'"
                End If
        End Select
    End Function
    ''' <summary>
    ''' Gives the fixed operator text used inside criteria strings. Only the symbols, LIKE, NOT
    ''' LIKE, IS NULL and IS NOT NULL are placed into text by GenerateFilterString2; the between and
    ''' In cases build their own text. An operation not listed here returns "".
    ''' </summary>
    Public Shared Function GetEnglishNameForOperation(op As SelectCompareOperations) As String
        Select Case op
            Case SelectCompareOperations.NoOperation
                Return ""
            Case SelectCompareOperations.Equal
                Return "="
            Case SelectCompareOperations.Greater
                Return ">"
            Case SelectCompareOperations.GreaterE
                Return ">="
            Case SelectCompareOperations.Less
                Return "<"
            Case SelectCompareOperations.LessE
                Return "<="
            Case SelectCompareOperations.NotEqual
                Return "<>"
            Case SelectCompareOperations.LikeMask
                Return "LIKE"
            Case SelectCompareOperations.NotLikeMask
                Return "NOT LIKE"
            Case SelectCompareOperations.ValueIsNullOrEmpty
                Return "IS NULL"
            Case SelectCompareOperations.ValueIsNotNullAndNotEmpty
                Return "IS NOT NULL"
            Case SelectCompareOperations.Between
                Return "BETWEEN"
            Case SelectCompareOperations.NotBetween
                Return "Not between"
            Case SelectCompareOperations.StartsWith
                Return "Starts with"
            Case SelectCompareOperations.EndsWith
                Return "Ends with"
            Case SelectCompareOperations.InOperator
                Return "In"
            Case SelectCompareOperations.NotIn
                Return "Not In"
        End Select
        Return ""
    End Function
    ''' <summary>
    ''' Walks the visible condition rows and builds one criterion per active row. Each criterion is
    ''' parsed separately, and all of them are joined with AND. The ByRef flags are written only
    ''' when at least one criterion was built; otherwise Nothing is returned and both flags are left
    ''' unchanged.
    ''' </summary>
    Public Function GenerateFilterString2(ByRef PreservePreviousSelection As Boolean, ByRef CaseSensitive As Boolean) As CriteriaOperator
        Dim sb As New StringBuilder()
        Dim res As CriteriaOperator = Nothing
        Dim CurrCol As String, Op As SelectCompareOperations, Value1, Value2 As String

        Dim SrchCrit() As CriteriaOperator = Nothing
        ' SrchCritCount is the index of the last stored criterion, and -1 means none. The array
        ' grows by one slot for each criterion added.
        Dim SrchCritCount = -1
        For i = 0 To DialogGrid.Grid.VisibleRowCount - 1
            Dim strCurr = ""
            Dim RowIndex As Integer = DialogGrid.Grid.GetRowHandleByVisibleIndex(i)
            If RowIndex < 0 Then
                Continue For
            End If
            Dim row As SelectByConditionGridRow = CType(DialogGrid.Grid.GetRow(RowIndex), SelectByConditionGridRow)
            CurrCol = row.ColCode
            Op = row.mOperation
            ' Rows with no operation are skipped and add nothing to the result.
            If IsNothing(Op) OrElse Op = SelectCompareOperations.NoOperation Then
                Continue For
            End If
            Value1 = row.ColValue1
            Value2 = row.ColValue2
            ' StartsWith and EndsWith are rewritten as LIKE with a % wildcard. For example, "ab"
            ' with StartsWith becomes "ab%" under LikeMask, and EndsWith gives "%ab".
            If Op = SelectCompareOperations.LikeMask Or Op = SelectCompareOperations.NotLikeMask Then
                Value1 = Value1.Trim()
            ElseIf Op = SelectCompareOperations.StartsWith Then
                Value1 = Value1.Trim() & "%"
                Op = SelectCompareOperations.LikeMask
            ElseIf Op = SelectCompareOperations.EndsWith Then
                Value1 = "%" & Value1.Trim()
                Op = SelectCompareOperations.LikeMask
            End If

            Dim strOP As String = GetEnglishNameForOperation(Op)
            Select Case Op
                Case SelectCompareOperations.Between
                    ' Both bounds are converted to literals. On string columns the column is
                    ' trimmed before comparing. An integer column Qty with bounds 5 and 10 gives
                    ' "([Qty] >= 5 AND [Qty] <= 10)".
                    Value1 = ExpressionValue(Value1.Trim(), CurrCol, row.ColumnType)
                    Value2 = ExpressionValue(Value2.Trim(), CurrCol, row.ColumnType)
                    If Value1 = "" Or Value2 = "" Then
                        strCurr = ""
                    Else
                        If row.ColumnType = QuataVik.Core.DataColumnType.String Then
                            strCurr = "(Trim([" & CurrCol & "]) >= " & Value1 & " AND Trim([" & CurrCol & "]) <= " & Value2 & ")"
                        Else
                            strCurr = "([" & CurrCol & "] >= " & Value1 & " AND [" & CurrCol & "] <= " & Value2 & ")"
                        End If
                    End If

                    res = CriteriaOperator.Parse(strCurr)

                ' Mirror image of Between: a row matches when it lies outside the inclusive range,
                ' so the two comparisons are joined with OR.
                Case SelectCompareOperations.NotBetween
                    Value1 = ExpressionValue(Value1.Trim(), CurrCol, row.ColumnType)
                    Value2 = ExpressionValue(Value2.Trim(), CurrCol, row.ColumnType)
                    If Value1 = "" Or Value2 = "" Then
                        strCurr = ""
                    Else
                        If row.ColumnType = QuataVik.Core.DataColumnType.String Then
                            strCurr = "(Trim([" & CurrCol & "]) < " & Value1 & " OR Trim([" & CurrCol & "]) > " & Value2 & ")"
                        Else
                            strCurr = "([" & CurrCol & "] < " & Value1 & " OR [" & CurrCol & "] > " & Value2 & ")"
                        End If
                    End If
                    res = CriteriaOperator.Parse(strCurr)

                Case SelectCompareOperations.ValueIsNullOrEmpty, SelectCompareOperations.ValueIsNotNullAndNotEmpty
                    ' The "EMPTY" probe picks the form. Non-string types get "IS NULL" or "IS NOT
                    ' NULL", so a Date column Due checked for blank gives "([Due] IS NULL)".
                    ' Strings are trimmed and compared with '', which treats whitespace-only text
                    ' as blank.
                    Value1 = ExpressionValue("EMPTY", CurrCol, row.ColumnType)
                    If Value1 = "Nothing" Then
                        strCurr = "([" & CurrCol & "] " & strOP & ")"
                    ElseIf Op = SelectCompareOperations.ValueIsNullOrEmpty Then
                        strCurr = "(Trim([" & CurrCol & "]) = '' )"
                    Else
                        strCurr = "(Trim([" & CurrCol & "]) <> '' )"
                    End If
                    res = CriteriaOperator.Parse(strCurr)
                Case SelectCompareOperations.InOperator, SelectCompareOperations.NotIn
                    Value1 = row.ColValue1
                    If Value1 = "" Then
                        Continue For
                    End If
                    ' Items are split on commas and each one is converted to a literal. For a
                    ' string column City with "A,B" the text becomes "(Trim([City]) IN
                    ' ('A','B'))". NotIn parses the same text and wraps it in a NotOperator.
                    Dim values = Split(Value1, ",")
                    If row.ColumnType = QuataVik.Core.DataColumnType.String Then
                        strCurr = "(Trim([" & CurrCol & "]) IN ("
                    Else
                        strCurr = "([" & CurrCol & "] IN ("
                    End If
                    For j = 0 To UBound(values)
                        values(j) = ExpressionValue(values(j), row.ColCode, row.ColumnType)
                        strCurr &= values(j)
                        If j <> UBound(values) Then
                            strCurr &= ","
                        Else
                            strCurr &= ")"
                        End If
                    Next
                    strCurr &= ")"
                    If Op = SelectCompareOperations.InOperator Then
                        res = CriteriaOperator.Parse(strCurr)
                    Else
                        res = New NotOperator(CriteriaOperator.Parse(strCurr))
                    End If
                Case Else

                    ' LIKE patterns are always quoted as strings, whatever the column type,
                    ' because the wildcard text is not a number or date. For example, StartsWith
                    ' "ab" on a string column Name gives "(Trim([Name]) LIKE 'ab%')".
                    If Op = SelectCompareOperations.LikeMask Or Op = SelectCompareOperations.NotLikeMask Then
                        Value1 = ExpressionValue(Value1.Trim(), CurrCol, QuataVik.Core.DataColumnType.String)
                    Else
                        Value1 = ExpressionValue(Value1.Trim(), CurrCol, row.ColumnType)
                    End If
                    If row.ColumnType = QuataVik.Core.DataColumnType.String Then
                        strCurr = "(Trim([" & CurrCol & "]) " & strOP & " " & Value1 & ")"
                    Else
                        strCurr = "([" & CurrCol & "] " & strOP & " " & Value1 & ")"
                    End If
                    res = CriteriaOperator.Parse(strCurr)
            End Select
            ' A criterion that parsed to Nothing is not added, so it cannot disturb the AND that
            ' joins the others.
            If Not IsNothing(res) Then
                ReDim Preserve SrchCrit(SrchCritCount + 1)
                SrchCritCount += 1
                SrchCrit(SrchCritCount) = res
            End If
        Next
        If SrchCritCount > -1 Then
            Dim Crit = CriteriaOperator.And(SrchCrit)
            PreservePreviousSelection = Me("PreserveSelection")
            ' The checkbox asks whether to ignore case, so the returned CaseSensitive flag is its
            ' inverse.
            CaseSensitive = Not CBool(Me("CaseInSensitive"))
            Return Crit
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Returns the same list object bound to the conditions grid, so it reflects the user's edits.
    ''' Its type matches ConstructUI's OldCondition parameter.
    ''' </summary>
    Public Function ConditionsList() As List(Of SelectByConditionGridRow)
        Return CType(DialogGrid.ItemsSource, List(Of SelectByConditionGridRow))
    End Function
    ''' <summary>
    ''' Empties the operation and both values of every visible row through the grid. BeginDataUpdate
    ''' and EndDataUpdate wrap the writes so the grid refreshes once rather than once per cell.
    ''' </summary>
    Private Sub ClearFilter(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim grd = DialogGrid.Grid
        grd.BeginDataUpdate()
        For i = 0 To grd.VisibleRowCount - 1
            Dim RowIndex As Integer = grd.GetRowHandleByVisibleIndex(i)
            If RowIndex >= 0 Then
                grd.SetCellValue(RowIndex, "OperationString", "")
                grd.SetCellValue(RowIndex, "ColValue1", "")
                grd.SetCellValue(RowIndex, "ColValue2", "")

            End If
        Next
        grd.EndDataUpdate()
        grd = Nothing
    End Sub
    ''' <summary>
    ''' The dialog counts as valid only when the conditions grid reports no validation error. Any
    ''' exception during that check is treated as invalid.
    ''' </summary>
    Private Sub GridRowSelectionWnd_WindowValidation(window As DialogWindow, args As DialogWindowValidationArgs) Handles Me.WindowValidation
        Try
            If DialogGrid.CalculateHasValidationError Then
                args.isValid = False
            Else
                args.isValid = True
            End If
        Catch ex As Exception
            args.isValid = False
        End Try
    End Sub
    ''' <summary>
    ''' Runs while the Operation cell changes, before the new value is stored. A between choice
    ''' shows ColValue2 at once. Otherwise the column is hidden only if no other row's stored
    ''' operation is a between one. The edited row's stored value is ignored because it is about to
    ''' be replaced: when row 1 changes from Between to "=" and no other row uses between, the
    ''' column hides.
    ''' </summary>
    Private Sub ViewCellValueChanging(sender As Object, e As DevExpress.Xpf.Grid.CellValueChangedEventArgs)
        Dim view = CType(sender, TableView)
        Dim cur = CType(sender, TableView).Grid.CurrentColumn
        Dim l = DevExpress.Xpf.Editors.EditorLocalizer.Active
        Dim between = l.GetLocalizedString(DevExpress.Xpf.Editors.EditorStringId.NumericFilterBarBetweenCriteriaName)
        Dim NotBetween = l.GetLocalizedString(DevExpress.Xpf.Editors.EditorStringId.NumericFilterBarNotBetweenCriteriaName)

        If cur.Name = "Operation" Then
            If CType(e.Value, String).ToString = between OrElse CType(e.Value, String).ToString = NotBetween Then
                DirectCast(view.Grid.Columns("ColValue2"), GridColumn).Visible = True
            Else
                Dim isbtw As Boolean = False

                Dim grd = DialogGrid.Grid
                For i = 0 To grd.VisibleRowCount - 1
                    Dim RowIndex As Integer = grd.GetRowHandleByVisibleIndex(i)
                    If RowIndex >= 0 Then
                        Dim op As String = grd.GetCellValue(RowIndex, "OperationString")
                        If (op = between Or op = NotBetween) AndAlso e.RowHandle <> RowIndex Then
                            isbtw = True
                            Exit For
                        ElseIf e.RowHandle = RowIndex AndAlso (CType(e.Value, String).ToString = between Or CType(e.Value, String).ToString = NotBetween) Then
                            isbtw = True
                            Exit For
                        End If
                    End If
                Next
                grd = Nothing
                If Not isbtw Then
                    DirectCast(view.Grid.Columns("ColValue2"), GridColumn).Visible = False
                End If
            End If
        End If
    End Sub
End Class
