' Builds and drives the interactive parts of a docked report panel: the totals grid, the
' permission queries, and handlers for mouse, keyboard, focus and docking events. InitColorsTotals
' creates fresh totals collections and binds the hidden grid to CellsTotals, with TotalsDct keyed
' by color beside it. The Allow functions pass MyReport's flags straight through. Several handlers
' only mark events handled to block default behaviour. The color handlers share the gUserColor
' brush, and the cell and row handlers set the active cell and run the default action.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media

Partial Public Class AsReportViewer
    Inherits DevExpress.Xpf.Docking.DocumentPanel

    ''' <summary>
    ''' Each call replaces TotalsDct and CellsTotals with new empty collections and rebuilds every
    ''' column, so any totals collected before are dropped.
    ''' </summary>
    Sub InitColorsTotals()
        With TotalsGrid
            ' This property is set through the class rather than this grid, so it affects every
            ' grid control in the process.
            DevExpress.Xpf.Grid.DataControlBase.AllowInfiniteGridSize = True
            TotalsDct = New Dictionary(Of Color, Integer)
            CellsTotals = New List(Of TotalDetails)
            .ItemsSource = CellsTotals
            .Columns.Clear()
            Dim col As DevExpress.Xpf.Grid.GridColumn
            col = New DevExpress.Xpf.Grid.GridColumn
            col.Header = Global.QuataVik.Core.UI.Resources.Color
            col.Name = "CellColor"
            col.FieldName = "CellColor"
            col.AllowEditing = DevExpress.Utils.DefaultBoolean.False
            col.ReadOnly = True
            ' The color column is unbound and is drawn by the ColorCelltemplate resource looked up
            ' on this panel.
            col.UnboundType = DevExpress.Data.UnboundColumnType.Object
            col.CellTemplate = Me.Resources("ColorCelltemplate")
            col.Width = 60
            .Columns.Add(col)
            col = New DevExpress.Xpf.Grid.GridColumn
            col.Header = Global.QuataVik.Core.UI.Resources.Summa
            col.FieldName = "Sum"
            ' The editor may open for selection, but ReadOnly keeps the value fixed. Comment is
            ' the only column users can change.
            col.AllowEditing = DevExpress.Utils.DefaultBoolean.True
            col.ReadOnly = True
            Dim calcEdit As DevExpress.Xpf.Editors.Settings.CalcEditSettings = New DevExpress.Xpf.Editors.Settings.CalcEditSettings()
            ' Sums show two decimals here, while the average column further down shows four. Both
            ' editors keep a precision of four.
            calcEdit.DisplayFormat = DecimalExtension.GetCurrencyFormat(16, 2)
            calcEdit.Precision = 4
            col.EditSettings = calcEdit
            .Columns.Add(col)
            col = New DevExpress.Xpf.Grid.GridColumn
            col.Header = Global.QuataVik.Core.UI.Resources.RepCount
            col.FieldName = "Cnt"
            col.AllowEditing = DevExpress.Utils.DefaultBoolean.True
            col.ReadOnly = True
            .Columns.Add(col)

            col = New DevExpress.Xpf.Grid.GridColumn
            col.Header = Global.QuataVik.Core.UI.Resources.RepAvg
            col.FieldName = "Avg"
            col.AllowEditing = DevExpress.Utils.DefaultBoolean.True
            col.ReadOnly = True
            calcEdit = New DevExpress.Xpf.Editors.Settings.CalcEditSettings()
            calcEdit.DisplayFormat = DecimalExtension.GetCurrencyFormat(16, 4)
            calcEdit.Precision = 4
            col.EditSettings = calcEdit
            .Columns.Add(col)

            col = New DevExpress.Xpf.Grid.GridColumn
            col.Header = Global.QuataVik.Core.UI.Resources.Comment
            col.FieldName = "Comment"
            col.AllowEditing = DevExpress.Utils.DefaultBoolean.True
            col.ReadOnly = False
            col.Width = 200
            .Columns.Add(col)
            Dim tv As New DevExpress.Xpf.Grid.TableView
            tv.SearchPanelPosition = DevExpress.Xpf.Grid.SearchPanelPosition.Bottom
            tv.ShowGroupPanel = False
            tv.NavigationStyle = DevExpress.Xpf.Grid.GridViewNavigationStyle.Row
            .View = tv
            ' The grid starts collapsed, so it must be made visible before any totals can be seen.
            .Visibility = Visibility.Collapsed
        End With
    End Sub

    Public Function AllowAdd() As Boolean
        Return (MyReport.AllowAdd)
    End Function

    Public Function AllowEdit() As Boolean
        Return (MyReport.AllowEdit)
    End Function

    Public Function AllowView() As Boolean
        Return (MyReport.AllowView)
    End Function

    Public Function AllowDelete() As Boolean
        Return (MyReport.AllowDelete)
    End Function

    Public Function AllowPreview() As Boolean
        Return (MyReport.AllowPreview)
    End Function

    Public Function AllowDocumentHistory() As Boolean
        Return (MyReport.AllowDocumentHistory)
    End Function

    Public Function AllowCreateCopy() As Boolean
        Return (MyReport.AllowCreateCopy)
    End Function
    ''' <summary>
    ''' Marking the preview event handled stops the double-click from reaching handlers further
    ''' along the route.
    ''' </summary>
    Private Sub scVfooter_PreviewMouseDoubleClick(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs)
        e.Handled = True
    End Sub

    Private Sub scVHeader_PreviewMouseDoubleClick(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Suppresses every context menu on the footer.
    ''' </summary>
    Private Sub myFooter_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs) Handles myFooter.ContextMenuOpening
        e.Handled = True
    End Sub

    Private Sub BarButtonHelp_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonHelp.ItemClick
        ' A failure while showing help goes to the host's error handler instead of escaping the
        ' event.
        Try
            Settings.HostingEnvironment().ShowHelp(MyReport.HelpId)
        Catch ex As Exception
            Settings.HostingEnvironment().ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Closing is cancelled and the item is only collapsed, so it can be shown again. When the
    ''' details panel is hidden, its check box is cleared so it matches.
    ''' </summary>
    Private Sub MainLayoutManager_DockItemClosing(sender As Object, e As DevExpress.Xpf.Docking.Base.ItemCancelEventArgs) Handles MainLayoutManager.DockItemClosing
        DirectCast(e, DevExpress.Xpf.Docking.Base.ItemEventArgs).Item.Visibility = Visibility.Collapsed
        e.Cancel = True
        If DirectCast(e, DevExpress.Xpf.Docking.Base.ItemEventArgs).Item Is DetailsPanel Then
            chkReportDetail.IsChecked = False
        End If
    End Sub

    Private Sub AsReportViewer_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        ' The status bar is shown when the panel floats, and this handler never hides it again.
        If Me.IsFloating Then
            RibbonStatusBar.Visibility = Visibility.Visible
        End If

    End Sub

    Private Sub AsReportViewer_LostKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs) Handles Me.LostKeyboardFocus
        ' Only the first focus loss after a refresh sends focus back to the flow document, because
        ' the flag is cleared here. The event is marked handled in every case.
        If bInRefresh Then
            Keyboard.Focus(myFlowDocument)
            FocusManager.SetFocusedElement(Me, myFlowDocument)
            bInRefresh = False
        End If
        e.Handled = True
    End Sub

    Private Sub DetailsPanel_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles DetailsPanel.PreviewKeyDown
        ' Ctrl+F is swallowed only when Control is the sole modifier, so Ctrl+Shift+F still gets
        ' through.
        If e.Key = Key.F AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
            e.Handled = True
            Return
        End If
    End Sub

    ''' <summary>
    ''' The dialog opens with the current user color, or the chooser's default if none exists. A
    ''' cancelled or closed dialog leaves the Nothing and False cases unchanged. On confirm, an
    ''' existing brush is changed in place so elements that use it update, and a new brush is made
    ''' only the first time.
    ''' </summary>
    Private Sub ShowColorEdit(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim uColor As New AsColors
        If IsNothing(gUserColor) Then
            uColor.ColorChooser.Color = uColor.ColorChooser.DefaultColor
        Else
            uColor.ColorChooser.Color = gUserColor.Color
        End If
        Dim dRes As Boolean? = uColor.ShowDialog
        If dRes = True Then
            If IsNothing(gUserColor) Then
                gUserColor = New SolidColorBrush(uColor.ColorChooser.Color)
            Else
                gUserColor.Color = uColor.ColorChooser.Color
            End If
        End If
    End Sub


    Private Sub ClearUserColors(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Acts on the host's current panel, which may not be this instance. If that panel is not a
        ' report viewer, nothing happens.
        Dim rep As AsReportViewer = TryCast(Settings.HostingEnvironment().CurrentPanel, AsReportViewer)
        If Not IsNothing(rep) Then
            rep.ClearUserColorsAll()
        End If
    End Sub

    Private Sub DefaultColorCell(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim rep As AsReportViewer = TryCast(Settings.HostingEnvironment().CurrentPanel, AsReportViewer)
        If Not IsNothing(rep) Then
            rep.ClearUserColorsActiveCell()
        End If
    End Sub

    Private Sub SelectCell(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim uBorder As TableCell = DirectCast(sender, TableCell)
        ActiveCell = uBorder
        ' Reads the cell number from its name, taken from the second character onward. For
        ' example, "C12" gives 12. A name that is not numeric after its first character makes CInt
        ' throw.
        ActiveRow.ActiveCell = CInt(Mid(uBorder.Name, 2))
    End Sub

    ''' <summary>
    ''' Runs the default action and marks the double-click handled.
    ''' </summary>
    Private Sub DoubleClickRow(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs)
        ExecDefaultFunction()
        e.Handled = True
    End Sub

End Class
