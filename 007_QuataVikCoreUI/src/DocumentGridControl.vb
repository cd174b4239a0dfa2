Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Editors.Settings
Imports DevExpress.Xpf.Grid

''' <summary>
''' The list part of a document or dialog: a grid of rows with a column of buttons beside it to
''' add, duplicate, edit, delete and move rows. The grid does not make rows itself; it raises an
''' event for each action and the window that owns it changes its rows. Deleting removes the row
''' from an IList source unless a DeletingRow handler cancels.
''' </summary>
Public Class DocumentGridControl
    Inherits UserControl

#Region "Delegates and events"
    Public Delegate Sub WriteToStatusBarForCurrentRowEventHandler(ByVal sender As Object, ByVal msg As String)
    Public Delegate Sub EscapePressedEventHandler(ByVal sender As Object, ByVal e As EventArgs)
    Public Delegate Sub EditingRowWithDialogEventHandler(ByVal sender As Object, ByVal e As DocumentGridDublicatingRowEventArgs, ByVal AllowEdit As Boolean, ByRef Result As Boolean)

    ''' <summary>
    ''' Handlers receive the "position / count" text from RowStatusText, or an empty string when the
    ''' grid has no visible rows.
    ''' </summary>
    Public Event WriteToStatusBarForCurrentRow As WriteToStatusBarForCurrentRowEventHandler
    Public Event EscapePressed As EscapePressedEventHandler
    Public Event ControlEnterPressed As EventHandler
    ''' <summary>
    ''' Raised at the start of every ConfigureButtons call, before any button state is computed. A
    ''' handler can therefore set the Allow* flags and have them apply in the same pass.
    ''' </summary>
    Public Event RefreshButtons As EventHandler
    ''' <summary>
    ''' AddingRow is raised outside dialog mode and AddingRowWithDialog inside it. The handler adds
    ''' the row itself and may set e.rowNumber to the list index to focus; a negative value focuses
    ''' the last visible row.
    ''' </summary>
    Public Event AddingRow(ByVal sender As Object, ByVal e As DocumentGridAddingRowEventArgs)
    Public Event AddingRowWithDialog(ByVal sender As Object, ByVal e As DocumentGridAddingRowEventArgs)
    ''' <summary>
    ''' The args carry the focused row handle. A handler that sets newRowNumber to a list index gets
    ''' that row focused; a negative value leaves focus unchanged.
    ''' </summary>
    Public Event DublicatingRow(ByVal sender As Object, ByVal e As DocumentGridDublicatingRowEventArgs)
    Public Event DublicatingRowWithDialog(ByVal sender As Object, ByVal e As DocumentGridDublicatingRowEventArgs)
    ''' <summary>
    ''' The AllowEdit argument is Not IsReadOnly, so a read-only grid still opens the dialog. The
    ''' handler sets Result to True to make the grid redraw the focused row.
    ''' </summary>
    Public Event EditingRowWithDialog As EditingRowWithDialogEventHandler
    ''' <summary>
    ''' Setting Cancel stops the removal. DeletedRow is raised only after the row has been removed
    ''' and the data refreshed.
    ''' </summary>
    Public Event DeletingRow(ByVal sender As Object, ByVal e As DocumentGridDeletingRowEventArgs)
    Public Event DeletedRow(ByVal sender As Object)
    ''' <summary>
    ''' Handlers must reorder the rows themselves. Afterwards the grid only refreshes and moves
    ''' focus one visible row in the chosen direction.
    ''' </summary>
    Public Event MovingRowUp(ByVal sender As Object, ByVal e As DocumentGridMovingRowUpOrDownEventArgs)
    Public Event MovingRowDown(ByVal sender As Object, ByVal e As DocumentGridMovingRowUpOrDownEventArgs)
    Public Event ClickDropDown(ByVal sender As Object, ByVal e As DocumentGridClickDropDownEventArgs)
    Public Event BeforeAddNewDropDown(ByVal sender As Object, ByVal e As DocumentGridClickDropDownEventArgs)

    ''' <summary>
    ''' Bubbles up from the grid whenever rows are added or deleted, so a window can mark itself
    ''' changed for every grid it holds.
    ''' </summary>
    Public Shared ReadOnly VisibleRowsCountChanged As RoutedEvent =
        EventManager.RegisterRoutedEvent("VisibleRowsCountChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(DocumentGridControl))
#End Region

#Region "Parts"
    Public ReadOnly Property Grid As GridControl
    Public ReadOnly Property View As TableView
    Public ReadOnly Property ButtonAdd As Button
    Public ReadOnly Property ButtonDublicate As Button
    Public ReadOnly Property ButtonEdit As Button
    Public ReadOnly Property ButtonDelete As Button
    Public ReadOnly Property ButtonUp As Button
    Public ReadOnly Property ButtonDown As Button
    ''' <summary>
    ''' Holds the six row buttons in creation order, then any buttons added by AddButton.
    ''' ShowButtons collapses the whole panel.
    ''' </summary>
    Private ReadOnly ButtonsPanel As StackPanel
    ''' <summary>
    ''' Fixed at construction. DialogMode combines it with IsGridMode on every call, so switching
    ''' IsGridMode changes the mode at run time.
    ''' </summary>
    Private ReadOnly mIsSupportDialogMode As Boolean
#End Region

    ''' <summary>
    ''' In dialog mode rows are added, duplicated and edited through the *WithDialog events, and
    ''' an edit button is shown.
    ''' </summary>
    Public Sub New(Optional ByVal IsSupportDialogMode As Boolean = False)
        mIsSupportDialogMode = IsSupportDialogMode
        AllowAdd = True
        AllowDelete = True
        AllowDublicate = True
        AllowEdit = True
        AllowMoveUp = False
        AllowMoveDown = False
        ' This runs before ButtonsPanel exists, which is why the ShowButtons setter checks for
        ' Nothing.
        ShowButtons = True
        Caption = ""

        View = New TableView()
        View.ShowGroupPanel = False
        View.AllowEditing = True
        Grid = New GridControl()
        Grid.View = View

        ' Must exist before the MakeButton calls below, because MakeButton adds each button to
        ' this panel.
        ButtonsPanel = New StackPanel With {.Orientation = Orientation.Vertical}
        ' The tooltips name the shortcut keys that DocumentGridControl_PreviewKeyDown handles.
        ButtonAdd = MakeButton("add_16.png", QuataVik.Core.Resources.NewAdd & " (Ins)", AddressOf ButtonAdd_Click)
        ButtonDublicate = MakeButton("copy_16.png", QuataVik.Core.Resources.Copy & " (F9)", AddressOf ButtonDublicate_Click)
        ButtonEdit = MakeButton("edit_16.png", QuataVik.Core.Resources.Edit & " (F4)", AddressOf ButtonEdit_Click)
        ButtonDelete = MakeButton("delete_16.png", QuataVik.Core.Resources.Delete & " (Ctrl+Del)", AddressOf ButtonDelete_Click)
        ButtonUp = MakeButton("arrow_up_16.png", UI.Resources.MoveUp, AddressOf ButtonUp_Click)
        ButtonDown = MakeButton("arrow_down_16.png", UI.Resources.MoveDown, AddressOf ButtonDown_Click)

        ' The button panel docks left and the grid, as the last child, fills the remaining space.
        Dim panel As New DockPanel()
        DockPanel.SetDock(ButtonsPanel, Dock.Left)
        panel.Children.Add(ButtonsPanel)
        panel.Children.Add(Grid)
        Content = panel
        MinHeight = 100

        AddHandler View.FocusedRowHandleChanged, AddressOf View_FocusedRowHandleChanged
        ' Preview handling on the control sees keys before the grid and its cell editors do.
        AddHandler Me.PreviewKeyDown, AddressOf DocumentGridControl_PreviewKeyDown
        ' Called only after every button exists. It sets the initial state, including hiding Up
        ' and Down because both move flags start False.
        ConfigureButtons()
    End Sub

    Private Function MakeButton(ByVal image As String, ByVal toolTip As String, ByVal handler As RoutedEventHandler) As Button
        ' Not focusable, so clicking a button leaves keyboard focus in the grid.
        Dim b As New Button With {.ToolTip = toolTip, .Focusable = False, .Margin = New Thickness(0, 0, 2, 2)}
        b.Content = New Image With {.Source = Settings.GetImage(image, False, ""), .Width = 16, .Height = 16}
        AddHandler b.Click, handler
        ButtonsPanel.Children.Add(b)
        Return b
    End Function

#Region "Properties"
    Public Property Caption As String
    Public Property Owner As Window
    Public Property IsRequired As Boolean
    ''' <summary>
    ''' The Allow* flags are read by ConfigureButtons and by each row action. Changing one does not
    ''' update the buttons until ConfigureButtons runs again.
    ''' </summary>
    Public Property AllowAdd As Boolean
    Public Property AllowDelete As Boolean
    Public Property AllowDublicate As Boolean
    Public Property AllowEdit As Boolean
    Public Property AllowMoveUp As Boolean
    Public Property AllowMoveDown As Boolean

    Private mShowButtons As Boolean
    Public Property ShowButtons As Boolean
        Get
            Return mShowButtons
        End Get
        Set(value As Boolean)
            mShowButtons = value
            ' The setter first runs from the constructor, before the panel is created.
            If ButtonsPanel IsNot Nothing Then ButtonsPanel.Visibility = If(value, Visibility.Visible, Visibility.Collapsed)
        End Set
    End Property

    Private mIsReadOnly As Boolean
    ''' <summary>
    ''' A read-only grid keeps its rows and disables editing and every row button.
    ''' </summary>
    Public Property IsReadOnly As Boolean
        Get
            Return mIsReadOnly
        End Get
        Set(value As Boolean)
            mIsReadOnly = value
            View.AllowEditing = Not value
            ' Re-evaluates every button so that all except Edit are disabled while the grid is
            ' read-only.
            ConfigureButtons()
        End Set
    End Property

    Public Property ItemsSource As Object
        Get
            Return Grid.ItemsSource
        End Get
        Set(value As Object)
            Grid.ItemsSource = value
            ' Button state depends on VisibleRowCount, so a new source must re-evaluate the
            ' buttons.
            ConfigureButtons()
        End Set
    End Property

    ''' <summary>
    ''' A grid that supports dialog mode edits its rows in the grid itself while this is True, and
    ''' through the *WithDialog events while it is False.
    ''' </summary>
    Public Property IsGridMode As Boolean

    ''' <summary>
    ''' Long captions wrap onto a second header line.
    ''' </summary>
    Public Property ShowColHeaderIn2Lines As Boolean

    Public ReadOnly Property HasValidationError As Boolean
        Get
            ' Unlike CalculateHasValidationError, this does not commit a pending edit first, so a
            ' value still in an open editor is not counted.
            Return View.HasValidationError
        End Get
    End Property
#End Region

#Region "Columns"
    Private Function AddColumn(ByVal name As String, ByVal caption As String, ByVal settings As BaseEditSettings) As DocumentGridColumn
        Dim col As New DocumentGridColumn()
        col.Name = name
        col.FieldName = name
        ' The header form is chosen per column when it is added, so ShowColHeaderIn2Lines affects
        ' only columns added after it is set.
        col.Header = If(ShowColHeaderIn2Lines, CObj(New TextBlock With {.Text = caption, .TextWrapping = TextWrapping.Wrap}), caption)
        col.EditSettings = settings
        Grid.Columns.Add(col)
        Return col
    End Function

    Public Function AddStringColumn(ByVal name As String, ByVal caption As String, Optional ByVal length As Short = 50, Optional ByVal trimValue As Boolean = False) As DocumentGridColumn
        Dim col = AddColumn(name, caption, New TextEditSettings With {.MaxLength = length})
        col.TrimValue = trimValue
        ' The width comes from the maximum length, not from the data.
        col.Width = SizeCalculator.WidthForString(length)
        Return col
    End Function

    Public Function AddNumberColumn(ByVal name As String, ByVal caption As String, Optional ByVal length As Short = 16, Optional ByVal precision As Short = 0, Optional ByVal [readOnly] As Boolean = False, Optional ByVal allowNegative As Boolean = False, Optional ByVal rightAlign As Boolean = True, Optional ByVal addSpaces As Boolean = False) As DocumentGridColumn
        ' For addSpaces True and precision 2 the mask is "#,##0.00"; for the defaults it is "0".
        ' The same string serves as both the edit mask and the display format.
        Dim mask As String = If(addSpaces, "#,##0", "0") & If(precision > 0, "." & New String("0"c, precision), "")
        Dim es As New TextEditSettings With {.MaskType = MaskType.Numeric, .Mask = mask, .DisplayFormat = mask, .MaskUseAsDisplayFormat = True,
            .HorizontalContentAlignment = If(rightAlign, EditSettingsHorizontalAlignment.Right, EditSettingsHorizontalAlignment.Left)}
        Dim col = AddColumn(name, caption, es)
        col.Precision = precision
        col.AllowNegativeNumbers = allowNegative
        col.Width = SizeCalculator.WidthForNumber(length)
        ' Column-level AllowEditing False also makes FocusRow skip this column when choosing the
        ' first editable column.
        If [readOnly] Then col.AllowEditing = DevExpress.Utils.DefaultBoolean.False
        Return col
    End Function

    Public Function AddBooleanColumn(ByVal name As String, ByVal caption As String) As DocumentGridColumn
        Return AddColumn(name, caption, New CheckEditSettings())
    End Function

    Public Function AddDateColumn(ByVal name As String, ByVal caption As String, Optional ByVal useLongDate As Boolean = False) As DocumentGridColumn
        ' "D" and "d" are the .NET long and short date patterns.
        Dim col = AddColumn(name, caption, New DateEditSettings With {.Mask = If(useLongDate, "D", "d"), .MaskUseAsDisplayFormat = True})
        col.Width = SizeCalculator.WidthForDate(useLongDate)
        Return col
    End Function

    ''' <summary>
    ''' A column whose button raises ClickDropDown; the owner fills the value.
    ''' </summary>
    Public Function AddDropDownColumn(ByVal name As String, ByVal caption As String, ByVal length As Short, Optional ByVal trimValue As Boolean = False, Optional ByVal glyph As GlyphKind = GlyphKind.Regular) As DocumentGridColumn
        Dim es As New ButtonEditSettings With {.MaxLength = length, .IsTextEditable = True}
        Dim col = AddColumn(name, caption, es)
        col.TrimValue = trimValue
        col.DropDownEnabled = True
        ' With own processing set, DropDownClick only writes back the handler's newValue and never
        ' opens a ModalBrowser. The extra 20 width makes room for the button.
        col.IsOwnProcessingClickDropDown = True
        col.Width = SizeCalculator.WidthForString(length) + 20
        AddDropDownButton(es, col, glyph)
        Return col
    End Function

    ''' <summary>
    ''' A column whose button opens the data view to pick a value, after ClickDropDown has been
    ''' raised.
    ''' </summary>
    Public Function AddDropDownColumn(ByVal name As String, ByVal caption As String, ByVal idv As IDataView, Optional ByVal trimValue As Boolean = False, Optional ByVal allowAdditionButtons As Boolean = False) As DocumentGridColumn
        ' MaxLength comes from the view; for an EnumDataView it is the length of the longest
        ' member name.
        Dim es As New ButtonEditSettings With {.MaxLength = idv.ValueMemberLength(), .IsTextEditable = True}
        Dim col = AddColumn(name, caption, es)
        col.TrimValue = trimValue
        col.DropDownEnabled = True
        col.AllowAdditionButtons = allowAdditionButtons
        col.DataView = idv
        AddDropDownButton(es, col, GlyphKind.Regular)
        Return col
    End Function

    Private Sub AddDropDownButton(ByVal es As ButtonEditSettings, ByVal col As DocumentGridColumn, ByVal glyph As GlyphKind)
        Dim bi As New ButtonInfo With {.GlyphKind = glyph}
        ' The lambda captures this column, and a button click always passes upClick False.
        AddHandler bi.Click, Sub(s, e) DropDownClick(col, False)
        es.Buttons.Add(bi)
    End Sub

    ''' <summary>
    ''' Adds a button below the row buttons and returns it for its Click handler.
    ''' </summary>
    Public Function AddButton(ByVal image As String, ByVal caption As String, ByVal toolTip As String) As Button
        ' Unlike MakeButton, this button stays focusable and gets no Click handler; an empty image
        ' path shows the caption text instead.
        Dim b As New Button With {.ToolTip = toolTip, .Margin = New Thickness(0, 0, 2, 2)}
        If String.IsNullOrEmpty(image) Then
            b.Content = caption
        Else
            b.Content = New Image With {.Source = Settings.GetImage(image, False, ""), .Width = 16, .Height = 16}
        End If
        ButtonsPanel.Children.Add(b)
        Return b
    End Function
#End Region

#Region "Row actions"
    ''' <summary>
    ''' Raises RefreshButtons so the owner can change the Allow* flags, then enables the buttons
    ''' from them.
    ''' </summary>
    Public Sub ConfigureButtons()
        RaiseEvent RefreshButtons(Me, EventArgs.Empty)
        ' Add stays enabled on an empty grid. Every other row button also requires at least one
        ' visible row.
        Dim hasRow As Boolean = Grid.VisibleRowCount > 0
        ButtonAdd.IsEnabled = Not IsReadOnly AndAlso AllowAdd
        ButtonDublicate.IsEnabled = Not IsReadOnly AndAlso AllowDublicate AndAlso hasRow
        ' Edit ignores IsReadOnly: in a read-only grid it opens the dialog with AllowEdit False.
        ' It is visible only in dialog mode.
        ButtonEdit.IsEnabled = AllowEdit AndAlso hasRow
        ButtonEdit.Visibility = If(DialogMode(), Visibility.Visible, Visibility.Collapsed)
        ButtonDelete.IsEnabled = Not IsReadOnly AndAlso AllowDelete AndAlso hasRow
        ButtonUp.IsEnabled = Not IsReadOnly AndAlso AllowMoveUp AndAlso hasRow
        ButtonDown.IsEnabled = Not IsReadOnly AndAlso AllowMoveDown AndAlso hasRow
        ' Up and Down are hidden unless allowed, whereas the other buttons are only disabled.
        ButtonUp.Visibility = If(AllowMoveUp, Visibility.Visible, Visibility.Collapsed)
        ButtonDown.Visibility = If(AllowMoveDown, Visibility.Visible, Visibility.Collapsed)
    End Sub

    ''' <summary>
    ''' Asks the owner for a new row and focuses it: the row number the handler sets, else the
    ''' last row.
    ''' </summary>
    Public Sub InnerAddRow(ByVal e As DocumentGridAddingRowEventArgs)
        ' Commits the open cell editor first, so the handler sees the current cell value before it
        ' changes the rows.
        View.CommitEditing()
        If DialogMode() Then
            RaiseEvent AddingRowWithDialog(Me, e)
        Else
            RaiseEvent AddingRow(Me, e)
        End If
        ' Refreshes before the handle is computed, so VisibleRowCount already includes the new
        ' row.
        AfterRowsChanged()
        ' rowNumber 3 focuses the row at list index 3. With rowNumber -1 and five visible rows,
        ' visible index 4 is focused. On an empty grid the index is -1, and FocusRow returns
        ' without focusing.
        Dim handle As Integer = If(e.rowNumber >= 0, Grid.GetRowHandleByListIndex(e.rowNumber), Grid.GetRowHandleByVisibleIndex(Grid.VisibleRowCount - 1))
        FocusRow(handle, e.FocusFirstColumn)
    End Sub

    Private Function DialogMode() As Boolean
        ' Dialog mode needs construction-time support and IsGridMode False.
        Return mIsSupportDialogMode AndAlso Not IsGridMode
    End Function

    Private Sub AddRow()
        ' Repeats the button's enabling conditions, because the Insert key reaches this method
        ' regardless of button state.
        If IsReadOnly OrElse Not AllowAdd Then Exit Sub
        InnerAddRow(New DocumentGridAddingRowEventArgs(Me))
    End Sub

    Private Sub DublicateRow()
        If IsReadOnly OrElse Not AllowDublicate OrElse Grid.VisibleRowCount = 0 Then Exit Sub
        View.CommitEditing()
        Dim e As New DocumentGridDublicatingRowEventArgs(Me, View.FocusedRowHandle)
        If DialogMode() Then
            RaiseEvent DublicatingRowWithDialog(Me, e)
        Else
            RaiseEvent DublicatingRow(Me, e)
        End If
        AfterRowsChanged()
        ' Focus moves only if a handler reported the new row's list index.
        If e.newRowNumber >= 0 Then FocusRow(Grid.GetRowHandleByListIndex(e.newRowNumber), True)
    End Sub

    Private Sub EditRow()
        ' DialogMode is not checked here; callers reach this through the Edit button, which is
        ' visible only in dialog mode, or through F4 in dialog mode.
        If Not AllowEdit OrElse Grid.VisibleRowCount = 0 Then Exit Sub
        Dim result As Boolean = False
        RaiseEvent EditingRowWithDialog(Me, New DocumentGridDublicatingRowEventArgs(Me, View.FocusedRowHandle), Not IsReadOnly, result)
        ' Result is passed ByRef, so it holds whatever the last handler set.
        If result Then Grid.RefreshRow(View.FocusedRowHandle)
    End Sub

    ''' <summary>
    ''' Removes the focused row from an IList source unless a DeletingRow handler cancels.
    ''' </summary>
    Private Sub DeleteRow()
        If IsReadOnly OrElse Not AllowDelete OrElse Grid.VisibleRowCount = 0 Then Exit Sub
        View.CommitEditing()
        ' The handle is taken once, and the same row is passed to handlers and removed afterwards.
        Dim rowHandle As Integer = View.FocusedRowHandle
        Dim e As New DocumentGridDeletingRowEventArgs(Me, rowHandle)
        RaiseEvent DeletingRow(Me, e)
        If e.Cancel Then Exit Sub
        Dim list = TryCast(Grid.ItemsSource, IList)
        ' A source that is not an IList loses no row here; a handler has to remove it. The
        ' refresh, DeletedRow and AfterRowsChanged still follow.
        If list IsNot Nothing Then list.Remove(Grid.GetRow(rowHandle))
        Grid.RefreshData()
        RaiseEvent DeletedRow(Me)
        AfterRowsChanged()
    End Sub

    Private Sub MoveRow(ByVal up As Boolean)
        If IsReadOnly OrElse Grid.VisibleRowCount = 0 Then Exit Sub
        View.CommitEditing()
        Dim e As New DocumentGridMovingRowUpOrDownEventArgs(Me, View.FocusedRowHandle)
        If up AndAlso AllowMoveUp Then
            RaiseEvent MovingRowUp(Me, e)
        ElseIf Not up AndAlso AllowMoveDown Then
            RaiseEvent MovingRowDown(Me, e)
        Else
            ' A disallowed direction exits after the commit, without refreshing or raising any
            ' event.
            Exit Sub
        End If
        Grid.RefreshData()
        ' Uses the visible index e.rowHandle has after the refresh, plus or minus one. Index 2
        ' moving up focuses index 1; index 0 moving up gives -1, and focus stays where it is.
        Dim visibleIndex As Integer = Grid.GetRowVisibleIndexByHandle(e.rowHandle) + If(up, -1, 1)
        If visibleIndex >= 0 AndAlso visibleIndex < Grid.VisibleRowCount Then View.FocusedRowHandle = Grid.GetRowHandleByVisibleIndex(visibleIndex)
        AfterRowsChanged()
    End Sub

    Private Sub AfterRowsChanged()
        ' Refreshes first, so the button state and status text use the current row count.
        Grid.RefreshData()
        ConfigureButtons()
        RaiseEvent WriteToStatusBarForCurrentRow(Me, RowStatusText())
        ' UIElement.RaiseEvent bubbles the routed event to enclosing elements, unlike the VB
        ' RaiseEvent statement used for the CLR events.
        Me.RaiseEvent(New RoutedEventArgs(VisibleRowsCountChanged, Me))
    End Sub

    Private Sub FocusRow(ByVal rowHandle As Integer, ByVal firstColumn As Boolean)
        If Grid.VisibleRowCount = 0 Then Exit Sub
        View.FocusedRowHandle = rowHandle
        If firstColumn Then
            ' Takes the first column in Grid.Columns order that is visible and not marked
            ' non-editable at column level.
            For Each col As GridColumn In Grid.Columns
                If col.Visible AndAlso col.AllowEditing <> DevExpress.Utils.DefaultBoolean.False Then
                    Grid.CurrentColumn = col
                    Exit For
                End If
            Next
        End If
        ' Opens the cell editor so the user can type straight into the focused row.
        View.ShowEditor()
    End Sub

    ''' <summary>
    ''' Commits a pending edit and reports whether any cell holds an invalid value.
    ''' </summary>
    Public Function CalculateHasValidationError() As Boolean
        View.CommitEditing()
        Return View.HasValidationError
    End Function
#End Region

#Region "Drop-down columns"
    Private Sub DropDownClick(ByVal col As DocumentGridColumn, ByVal upClick As Boolean)
        ' A read-only grid ignores drop-down clicks unless the column opts in.
        If IsReadOnly AndAlso Not col.IsRaiseClickDropDownEventInReadOnlyMode Then Exit Sub
        View.CommitEditing()
        Dim rowHandle As Integer = View.FocusedRowHandle
        ' The bottom-left corner of the whole control, in screen coordinates, positions the
        ' browser below the control rather than below the cell.
        Dim point As Point = Me.PointToScreen(New Point(0, Me.ActualHeight))
        Dim args As New DocumentGridClickDropDownEventArgs With {
            .grid = Me, .rowHandle = rowHandle, .column = col, .Left = point.X, .Top = point.Y,
            .value = CStr(If(Grid.GetCellValue(rowHandle, col.FieldName), "")), .Owner = If(Owner, Window.GetWindow(Me)), .UpClick = upClick}
        RaiseEvent ClickDropDown(Me, args)
        If col.IsOwnProcessingClickDropDown OrElse col.DataView Is Nothing OrElse IsReadOnly Then
            ' Only a non-Nothing newValue from a handler is written, so a handler that sets
            ' nothing leaves the cell unchanged.
            If args.newValue IsNot Nothing Then Grid.SetCellValue(rowHandle, col.FieldName, args.newValue)
            Exit Sub
        End If
        ' The browser reads position, lookup value and owner from args after the handler ran, so a
        ' ClickDropDown handler can change them.
        Dim browser As New ModalBrowser(col.DataView, False) With {.Top = args.Top, .Left = args.Left, .LookUpValue = args.value, .Owner = args.Owner}
        If browser.Show(upClick) Then
            ' The selected row index is turned into the stored value through ValueMember; for an
            ' EnumDataView that is the member name.
            Grid.SetCellValue(rowHandle, col.FieldName, col.DataView.ValueMember(browser.SelectedRowIndex))
            View.CommitEditing()
        End If
    End Sub
#End Region

#Region "Keys and status"
    Private Sub DocumentGridControl_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        Select Case e.Key
            Case Key.Escape
                ' While an editor is open, Escape is not marked handled and passes on to the grid.
                If Not View.IsEditorOpen Then
                    RaiseEvent EscapePressed(Me, EventArgs.Empty)
                    e.Handled = True
                End If
            Case Key.Enter
                ' Only Control alone counts; Ctrl+Shift+Enter does not match.
                If Keyboard.Modifiers = ModifierKeys.Control Then
                    RaiseEvent ControlEnterPressed(Me, EventArgs.Empty)
                    e.Handled = True
                End If
            Case Key.Insert
                ' Insert and F9 are marked handled even when the action is disallowed, since the
                ' guards sit inside AddRow and DublicateRow.
                AddRow()
                e.Handled = True
            Case Key.F9
                DublicateRow()
                e.Handled = True
            Case Key.F4
                If DialogMode() Then
                    EditRow()
                    e.Handled = True
                ElseIf TypeOf Grid.CurrentColumn Is DocumentGridColumn AndAlso CType(Grid.CurrentColumn, DocumentGridColumn).DropDownEnabled Then
                    DropDownClick(CType(Grid.CurrentColumn, DocumentGridColumn), False)
                    e.Handled = True
                End If
            Case Key.Delete
                If Keyboard.Modifiers = ModifierKeys.Control Then
                    ' A plain Delete is not handled here and reaches the grid.
                    DeleteRow()
                    e.Handled = True
                End If
        End Select
    End Sub

    Private Function RowStatusText() As String
        If Grid.VisibleRowCount = 0 Then Return ""
        ' A focused row at visible index 2 of 7 gives "3 / 7".
        Return String.Format("{0} / {1}", Grid.GetRowVisibleIndexByHandle(View.FocusedRowHandle) + 1, Grid.VisibleRowCount)
    End Function

    Private Sub View_FocusedRowHandleChanged(sender As Object, e As FocusedRowHandleChangedEventArgs)
        RaiseEvent WriteToStatusBarForCurrentRow(Me, RowStatusText())
    End Sub

    Private Sub ButtonAdd_Click(sender As Object, e As RoutedEventArgs)
        AddRow()
    End Sub
    Private Sub ButtonDublicate_Click(sender As Object, e As RoutedEventArgs)
        DublicateRow()
    End Sub
    Private Sub ButtonEdit_Click(sender As Object, e As RoutedEventArgs)
        EditRow()
    End Sub
    Private Sub ButtonDelete_Click(sender As Object, e As RoutedEventArgs)
        DeleteRow()
    End Sub
    Private Sub ButtonUp_Click(sender As Object, e As RoutedEventArgs)
        MoveRow(True)
    End Sub
    Private Sub ButtonDown_Click(sender As Object, e As RoutedEventArgs)
        MoveRow(False)
    End Sub
#End Region

End Class
