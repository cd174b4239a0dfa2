' Drives an import of exchange data from an XML file in a ribbon window: Open parses the file
' through the exchange processor into numbered ContentRow items, Summarize groups them by item
' type, and two grids let the user pick rows either one by one or per type. The selection lives in
' a single dictionary keyed by row number, and both grids read their checkbox columns from it.
' Import hands the chosen rows to a BackgroundWorker that imports each row in its own transaction
' and reports every row back to the UI thread. The integer State (0 no file, 1 file loaded, 2
' importing) gates buttons, edits and closing, and Save writes the selected rows back to XML.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports DevExpress.Xpf.Grid
Imports DevExpress.XtraEditors

Public Class ImportWindow
    Inherits DevExpress.Xpf.Ribbon.DXRibbonWindow
    ''' <summary>
    ''' Shared by every handler: 0 means no file, 1 a parsed file, 2 an import in progress. Closing
    ''' the window and changes to the selection are refused while it is 2.
    ''' </summary>
    Private State As Integer
    ''' <summary>
    ''' Created from the business objects server in the constructor. Used to parse files, render
    ''' items as XML and serialize them on Save.
    ''' </summary>
    Private EP As Exchange.ExchangeProcessorBase

    ''' <summary>
    ''' One entry per distinct item type found in FileContent. Rebuilt by Summarize after every
    ''' Open.
    ''' </summary>
    Private SummarizedContent As BindingList(Of SummarizedContentRow)
    ''' <summary>
    ''' Parsed rows in file order. Row Number equals list index + 1, which RowProcessed relies on to
    ''' find the grid row.
    ''' </summary>
    Private FileContent As BindingList(Of ContentRow)

    ''' <summary>
    ''' Current selection keyed by ContentRow.Number. It is the only store of the checkbox state
    ''' shown in both grids.
    ''' </summary>
    Private SelectedRows As Dictionary(Of Integer, ContentRow)
    Private WithEvents worker As BackgroundWorker
    ''' <summary>
    ''' Counted on the UI thread by RowProcessed and reset at the start of DoWork. The completion
    ''' message is built from these two counters.
    ''' </summary>
    Private ImportedCount As Integer
    Private ImportErrorsCount As Integer

    Private Const RegistryKey As String = "ImportWindow"
    Private Const DefaultWidth As Double = 870
    Private Const DefaultHeight As Double = 560
    ''' <summary>
    ''' True while registry settings are being applied, so Ribbon_SizeChanged does not write
    ''' half-restored values back.
    ''' </summary>
    Private mRestoringSettings As Boolean = False
    ''' <summary>
    ''' Last known quick access toolbar position. Ribbon_SizeChanged compares against it to detect a
    ''' change by the user.
    ''' </summary>
    Private mRibbonToolbarShowAbove As Boolean = True
    Private mIsLogoutConnectionWhenClosing As Boolean = True
    Private localBOS As BusinessObjectsServerBase
    ''' <summary>
    ''' Set on the UI thread from the check items just before RunWorkerAsync, then read by the
    ''' worker for every row.
    ''' </summary>
    Private DocImportMode As Exchange.ImportMode

    Public Sub New(ByVal BOS As BusinessObjectsServerBase)
        InitializeComponent()
        ' Borrows the icon of the hosting application's window. HostingEnvironment must therefore
        ' be castable to Window.
        Me.Icon = CType(HostingEnvironment, Window).Icon
        EP = BOS.CreateExchangeProcessor
        ' Kept for the transactions in DoWork and for Logout when the window closes.
        localBOS = BOS
    End Sub

    ''' <summary>
    ''' Defaults to True. Set it to False when the caller keeps using the same server connection
    ''' after this window closes.
    ''' </summary>
    Public WriteOnly Property SetLogoutConnectionWhenClosing() As Boolean
        Set(ByVal value As Boolean)
            mIsLogoutConnectionWhenClosing = value
        End Set
    End Property

    Private Sub ImportWindow_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' Runs on every activation, so font settings changed elsewhere are applied when the user
        ' returns to the window.
        Settings.SetFonts(Me)
        SummarizedTab.Focus()
    End Sub

    Private Sub ImportWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Me.Title = Core.Resources.Import
        RibbonPageMain.Caption = Core.Resources.Home
        RibbonPageOptions.Caption = Core.Resources.Options
        RibbonPageImportFile.Caption = Core.Resources.File
        RibbonPageSelectedRows.Caption = Core.Resources.SelectedRows
        RibbonPageList.Caption = Core.Resources.AllRows

        RibbonPageDocImportMode.Caption = Core.Resources.DocumentsImportMode
        BarButtonOpen.Content = Core.Resources.Open
        BarButtonClose.Content = Core.Resources.Close
        BarButtonImport.Content = Core.Resources.Import
        BarButtonSave.Content = Core.Resources.Save
        BarButtonSelectAll.Content = Core.Resources.SelectWord
        BarButtonUnselectAll.Content = Core.Resources.Deselect

        BarCheckItemPreserveState.Content = Core.Resources.PreserveState
        BarCheckItemReregisterAll.Content = Core.Resources.ReregisterAll
        BarCheckItemRegistredMakeDraft.Content = Core.Resources.RegistredMakeDraft
        ' The draft option is hidden for the HRMS system type. The fallback in
        ' BarButtonImport_ItemClick can still pick MakeDraft when nothing is checked.
        BarCheckItemRegistredMakeDraft.IsVisible = SettingsHelper.SystemType <> SystemTypes.HRMS

        BarEditItemImportProgress.Content = Core.Resources.ImportProgress
        SummarizedTab.Header = Core.Resources.Summarized
        DetailedTab.Header = Core.Resources.Details
        LGDetailedView.Header = Core.Resources.ImportedData
        LGErrorView.Header = Core.Resources.ErrorWord

        RibbonPageHelp.Caption = Core.Resources.Help
        BarButtonHelp.Content = Core.Resources.Help

        TypeCaptionColumn.Header = Core.Resources.ImportDataType
        CountColumn.Header = Core.Resources.Quantity
        CountSelectedColumn.Header = Core.Resources.SelectedRows
        ImportedColumn.Header = Core.Resources.Imported
        ErrorsColumn.Header = Core.Resources.ImportErrorsCount

        NumberColumn.Header = Core.Resources.Number
        CaptionColumn.Header = Core.Resources.Name
        LineNumberColumn.Header = Core.Resources.LineInFile
        LinePositionColumn.Header = Core.Resources.PositionInRow

        StateColumn.Header = Core.Resources.State

        ' Preserve state is the default mode. Checking it here also fires its CheckedChanged
        ' handler, which clears the other two options.
        BarCheckItemPreserveState.IsChecked = True

        ' Binding lists let Clear and Add in the Open and Close handlers reach the grids without
        ' rebinding.
        SummarizedContent = New BindingList(Of SummarizedContentRow)
        SummarizedContentGrid.ItemsSource = SummarizedContent
        FileContent = New BindingList(Of ContentRow)
        FileContentGrid.ItemsSource = FileContent

        With SummarizedContentGridView
            .AllowMoveColumnToDropArea = False
            .IsColumnMenuEnabled = False
        End With

        With FileContentGridView
            .AllowMoveColumnToDropArea = False
            .IsColumnMenuEnabled = False
        End With

        ' The selection dictionary and the worker are created here, not in the constructor. No
        ' handler that uses them may run before Loaded.
        SelectedRows = New Dictionary(Of Integer, ContentRow)

        worker = New BackgroundWorker

        SetButtons()
        ' Restoring comes after SetButtons so that window size and ribbon state come from the
        ' registry, not from the XAML defaults.
        RestoreSettings()

        SetCoreImages(BarManager)
    End Sub

    Private Sub ImportWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Cancels the close while the background import runs, so the worker never outlives the
        ' window.
        If State = 2 Then e.Cancel = True
        ' Settings are stored and the connection logged out only when the close really goes ahead.
        If Not e.Cancel AndAlso localBOS IsNot Nothing Then
            StoreSettings()
            If mIsLogoutConnectionWhenClosing Then
                localBOS.Logout()
            End If
        End If
    End Sub


    ''' <summary>
    ''' Central enable/disable logic; every handler that changes State or the selection calls it
    ''' afterwards.
    ''' </summary>
    Private Sub SetButtons()
        If State = 0 Then '0: Not opened file
            BarButtonOpen.IsEnabled = True
            BarButtonClose.IsEnabled = False
            BarButtonImport.IsEnabled = False
            BarButtonSave.IsEnabled = False
            BarButtonSelectAll.IsEnabled = False
            BarButtonUnselectAll.IsEnabled = False
            BarCheckItemPreserveState.IsEnabled = True
            BarCheckItemReregisterAll.IsEnabled = True
            BarCheckItemRegistredMakeDraft.IsEnabled = True
            BarEditItemImportProgress.IsVisible = False
        ElseIf State = 1 Then '1: Opened file and parsed, possible import	
            BarButtonOpen.IsEnabled = True
            BarButtonClose.IsEnabled = True
            ' Import and Save need at least one selected row; Select/Deselect all need at least
            ' one parsed row.
            BarButtonImport.IsEnabled = SelectedRows.Count > 0
            BarButtonSave.IsEnabled = SelectedRows.Count > 0
            BarButtonSelectAll.IsEnabled = FileContent.Count > 0
            BarButtonUnselectAll.IsEnabled = FileContent.Count > 0
            BarCheckItemPreserveState.IsEnabled = True
            BarCheckItemReregisterAll.IsEnabled = True
            BarCheckItemRegistredMakeDraft.IsEnabled = True
            BarEditItemImportProgress.IsVisible = False
        ElseIf State = 2 Then  '2: import proccess	
            BarButtonOpen.IsEnabled = False
            BarButtonClose.IsEnabled = False
            BarButtonImport.IsEnabled = False
            BarButtonSave.IsEnabled = False
            BarButtonSelectAll.IsEnabled = False
            BarButtonUnselectAll.IsEnabled = False
            BarCheckItemPreserveState.IsEnabled = False
            BarCheckItemReregisterAll.IsEnabled = False
            BarCheckItemRegistredMakeDraft.IsEnabled = False
            BarEditItemImportProgress.IsVisible = True
        End If
    End Sub

    ''' <summary>
    ''' Builds one summary row per distinct TypeName, taking the caption of the first row of that
    ''' type. For example, rows of types A, B, A give two summary rows, A then B.
    ''' </summary>
    Private Sub Summarize()
        SummarizedContent.Clear()
        Dim row As SummarizedContentRow
        For Each r In FileContent
            Dim tn = r.TypeName
            row = Nothing
            ' Linear search of the summary list. At most one entry can match, because a new entry
            ' is added only when none exists.
            For Each rs In SummarizedContent
                If rs.TypeName = tn Then
                    row = rs
                End If
            Next
            If row Is Nothing Then
                row = New SummarizedContentRow With {.TypeName = tn, .TypeCaption = r.Caption}
                SummarizedContent.Add(row)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Applies one selection value to every file row of a type and refreshes each affected grid
    ''' row. List index i is converted to a row handle because sorting or filtering can make them
    ''' differ.
    ''' </summary>
    Private Sub SetSummarizedSelected(ByVal TypeName As String, ByVal value As Boolean)
        For i = 0 To FileContent.Count - 1
            Dim row As ContentRow = FileContent.Item(i)
            If row.TypeName = TypeName Then
                Selected(row) = value
                Dim rowHandle As Integer = FileContentGrid.GetRowHandleByListIndex(i)
                FileContentGrid.RefreshRow(rowHandle)
            End If
        Next
        SummarizedContentGridRefershRow(TypeName)
    End Sub

    ''' <summary>
    ''' Counts a type's rows by selection and import state in one pass over FileContent. All four
    ''' outputs are reset first, so the caller's values are never carried over.
    ''' </summary>
    Private Sub SumByTypeName(ByVal TypeName As String, ByRef TotalCount As Integer, ByRef SelectedCount As Integer, ByRef ImportedCount As Integer, ByRef ErrorsCount As Integer)
        TotalCount = 0
        SelectedCount = 0
        ImportedCount = 0
        ErrorsCount = 0
        For Each row In FileContent
            If row.TypeName = TypeName Then
                TotalCount += 1
                If Selected(row) Then SelectedCount += 1
                ' Row states: 1 counts as imported, 2 as failed; 0 (not processed) adds only to
                ' the total.
                If row.State = 1 Then ImportedCount += 1
                If row.State = 2 Then ErrorsCount += 1
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes "current of visible" to the status bar using a 1-based visible index, e.g. the third
    ''' visible row of 40 shows 3 and 40. A focused handle that is not a data row shows 0.
    ''' </summary>
    Private Sub RowChanged(ByVal view As TableView)
        Dim handle = view.FocusedRowHandle
        Dim grid = view.Grid
        Dim s As String = ""
        If CommonEventHandlers.isDataRow(handle, grid) Then
            s = String.Format(Core.Resources.StatusRows, grid.GetRowVisibleIndexByHandle(handle) + 1, grid.VisibleRowCount)
        Else
            s = String.Format(Core.Resources.StatusRows, 0, grid.VisibleRowCount)
        End If
        StatusBarCurrentRow.Content = s
    End Sub

    ''' <summary>
    ''' Only visible rows are changed, so rows hidden by a grid filter keep their selection.
    ''' </summary>
    Private Sub AllDetailed(ByVal op As Boolean)
        Dim RowVisibleIndex As Integer
        Dim handle As Integer
        Dim row As ContentRow
        For RowVisibleIndex = 0 To FileContentGrid.VisibleRowCount - 1
            handle = FileContentGrid.GetRowHandleByVisibleIndex(RowVisibleIndex)
            row = FileContentGrid.GetRow(handle)
            Me.Selected(row) = op
        Next
        ' Both grids refresh because the summary counts and tri-state checkboxes are computed from
        ' the selection.
        FileContentGrid.RefreshData()
        SummarizedContentGrid.RefreshData()
        StatusBarSelected.Content = SelectedRows.Count
    End Sub

    ''' <summary>
    ''' Selection is keyed by Number, so selecting twice or deselecting an unselected row changes
    ''' nothing.
    ''' </summary>
    Private Property Selected(ByVal row As ContentRow) As Boolean
        Get
            Return SelectedRows.ContainsKey(row.Number)
        End Get
        Set(ByVal value As Boolean)
            If value Then
                If Not SelectedRows.ContainsKey(row.Number) Then
                    SelectedRows.Add(row.Number, row)
                End If
            Else
                If SelectedRows.ContainsKey(row.Number) Then
                    SelectedRows.Remove(row.Number)
                End If
            End If
        End Set
    End Property

    Private Sub SummarizedContentGridRefershRow(ByVal TypeName As String)
        For i = 0 To SummarizedContent.Count - 1
            If SummarizedContent.Item(i).TypeName = TypeName Then
                Dim rowHandle As Integer = SummarizedContentGrid.GetRowHandleByListIndex(i)
                SummarizedContentGrid.RefreshRow(rowHandle)
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Shows the focused row's item as XML produced by the exchange processor, plus its stored
    ''' exception text if the last import of that row failed.
    ''' </summary>
    Private Sub RefreshDetails()
        If FileContentGridView.Grid.CurrentItem IsNot Nothing Then
            Dim currentRow As ContentRow = FileContentGridView.Grid.CurrentItem
            TEDetailedView.EditValue = currentRow.Item.ToXml(EP)
            If currentRow.Exception IsNot Nothing Then
                TEErrorView.EditValue = currentRow.ExceptionToString
            Else
                TEErrorView.EditValue = ""
            End If
        Else
            TEDetailedView.EditValue = ""
            TEErrorView.EditValue = ""
        End If

        ' The error panel is collapsed whenever there is no error text, including when no row is
        ' focused.
        LGErrorView.Visibility = If(CStr(TEErrorView.EditValue) = "", Visibility.Collapsed, Visibility.Visible)
    End Sub

#Region "Save and restore user settings"
    ''' <summary>
    ''' Reads size, window state and ribbon state from HKCU under the application key plus
    ''' "ImportWindow". A missing key or any exception falls back to scaled defaults.
    ''' </summary>
    Protected Sub RestoreSettings()
        Dim failed As Boolean = False
        Try
            mRestoringSettings = True

            Dim key As Microsoft.Win32.RegistryKey
            key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SettingsHelper.RegistryKey & "\" & ImportWindow.RegistryKey, False)
            If key Is Nothing Then
                failed = True
            Else
                Dim dWidth As Double = 0
                ' Stored values are strings. A value that is unparsable or not positive leaves the
                ' current size unchanged instead of failing the restore.
                If Double.TryParse(key.GetValue("Width", DefaultWidth).ToString(), dWidth) Then
                    If dWidth > 0 Then Me.Width = dWidth
                End If
                Dim dHeight As Double = 0
                If Double.TryParse(key.GetValue("Height", DefaultHeight).ToString(), dHeight) Then
                    If dHeight > 0 Then Me.Height = dHeight
                End If

                Dim RibbonToolbarMode As Boolean = key.GetValue("RibbonToolbarMode", "1").ToString = "1"
                ' "0" means maximized. Any other value, or a missing one, gives a normal window.
                If key.GetValue("State", "1").ToString = "0" Then
                    Me.WindowState = System.Windows.WindowState.Maximized
                Else
                    Me.WindowState = System.Windows.WindowState.Normal
                End If

                Ribbon.ToolbarShowMode = If(RibbonToolbarMode, DevExpress.Xpf.Ribbon.RibbonQuickAccessToolbarShowMode.ShowAbove, DevExpress.Xpf.Ribbon.RibbonQuickAccessToolbarShowMode.ShowBelow)
                Ribbon.IsMinimized = key.GetValue("RibbonMinimized", "1").ToString = "1"
                key.Close()
            End If
        Catch ex As Exception
            failed = True
        Finally
            mRestoringSettings = False
        End Try

        ' Fallback path, also guarded by mRestoringSettings so the ribbon changes below are not
        ' written back by Ribbon_SizeChanged.
        If failed Then
            mRestoringSettings = True
            Me.Width = SizeCalculator.Width(DefaultWidth)
            Me.Height = SizeCalculator.Height(DefaultHeight)
            Ribbon.ToolbarShowMode = DevExpress.Xpf.Ribbon.RibbonQuickAccessToolbarShowMode.ShowAbove
            Ribbon.IsMinimized = True
            ' Keeps the change detection in Ribbon_SizeChanged in line with the default just
            ' applied.
            mRibbonToolbarShowAbove = Ribbon.ToolbarShowMode = DevExpress.Xpf.Ribbon.RibbonQuickAccessToolbarShowMode.ShowAbove
            mRestoringSettings = False
        End If
    End Sub

    ''' <summary>
    ''' Width and height are written only in the normal state, so a maximized window keeps its last
    ''' normal size for the next restore. A minimized window stores no State value. Any registry
    ''' error is ignored.
    ''' </summary>
    Protected Sub StoreSettings()
        Try
            Dim key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(SettingsHelper.RegistryKey & "\" & ImportWindow.RegistryKey)
            If key IsNot Nothing Then
                If Me.WindowState = System.Windows.WindowState.Normal Then
                    'save width and height
                    key.SetValue("Width", Me.Width.ToString)
                    key.SetValue("Height", Me.Height.ToString)
                    'remember we are in normal state
                    key.SetValue("State", "1")
                ElseIf Me.WindowState = System.Windows.WindowState.Maximized Then
                    'remember we are in maximized state
                    key.SetValue("State", "0")
                End If
                'store toolbar and ribbon minimized state
                key.SetValue("RibbonMinimized", If(Ribbon.IsMinimized, "1", "0"))
                ' "1" means the quick access toolbar is above the ribbon, matching what
                ' RestoreSettings expects.
                key.SetValue("RibbonToolbarMode", If(Ribbon.ToolbarShowMode = DevExpress.Xpf.Ribbon.RibbonQuickAccessToolbarShowMode.ShowAbove, "1", "0"))
                key.Close()
            End If
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region "Open file parse button pressed"
    ''' <summary>
    ''' Opens an XML file, parses it, rebuilds both grids and moves to State 1. A cancelled dialog
    ''' leaves the previous content and State untouched.
    ''' </summary>
    Private Sub BarButtonOpen_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonOpen.ItemClick
        Try
            Dim Dialog As New Microsoft.Win32.OpenFileDialog
            Dim key As Microsoft.Win32.RegistryKey
            key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SettingsHelper.RegistryKey, False)
            If key IsNot Nothing Then
                ' The last import directory is kept in the shared application key, not the window
                ' subkey. The current directory is used when none is stored.
                Dialog.InitialDirectory = DirectCast(key.GetValue("ImportDirectory", IO.Directory.GetCurrentDirectory), String)
            End If
            ' Falls back to the current directory when the settings key is missing or the stored
            ' directory no longer exists.
            If key Is Nothing OrElse Not IO.Directory.Exists(Dialog.InitialDirectory) Then
                Dialog.InitialDirectory = IO.Directory.GetCurrentDirectory()
            End If
            If key IsNot Nothing Then key.Close()

            Dialog.DefaultExt = ".xml" ' Default file extension
            Dialog.Filter = "XML Files (.xml)|*.xml" ' Filter files by extension
            ' ShowDialog returns a nullable Boolean; cancel or no result counts as False.
            If Dialog.ShowDialog().GetValueOrDefault Then
                Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait
                Dim filename = Dialog.FileName
                key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(SettingsHelper.RegistryKey)
                ' The directory is remembered before parsing, so it is kept even if parsing then
                ' fails.
                key.SetValue("ImportDirectory", IO.Path.GetDirectoryName(filename))
                key.Close()

                Dim result = EP.Parse(filename)

                FileContent.Clear()
                Dim count As Integer = 0
                ' Numbers rows 1, 2, 3 in parse order. These numbers become the selection keys and
                ' the list index + 1 used by RowProcessed.
                For Each row In result
                    count += 1
                    FileContent.Add(New ContentRow(row, count))
                Next

                Summarize()

                StatusBarCurrentFile.Content = filename
                ' A new file starts with nothing selected, because old numbers would point at
                ' different rows.
                SelectedRows.Clear()
                StatusBarSelected.Content = SelectedRows.Count

                ' Focusing the first visible row triggers RefreshDetails, so the details pane
                ' shows the first item at once.
                If FileContentGrid.VisibleRowCount > 0 Then
                    Dim handle = FileContentGrid.GetRowHandleByVisibleIndex(0)
                    FileContentGridView.Grid.CurrentItem = FileContentGrid.GetRow(handle)
                End If

                Mouse.OverrideCursor = Nothing

                State = 1
            End If
        Catch ex As Exception
            HostingEnvironment.ErrorHandler(ex)
        Finally
            ' Runs on success, cancel and failure alike, so the buttons always match the resulting
            ' State.
            SetButtons()
        End Try
    End Sub
#End Region

#Region "Close button pressed"
    ''' <summary>
    ''' Empties both lists and the selection and returns to State 0. Parsed data is discarded, not
    ''' saved.
    ''' </summary>
    Private Sub BarButtonClose_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonClose.ItemClick
        Try
            StatusBarCurrentFile.Content = ""
            State = 0
            SummarizedContent.Clear()
            FileContent.Clear()
            SelectedRows.Clear()
            StatusBarSelected.Content = SelectedRows.Count
        Catch ex As Exception
            HostingEnvironment.ErrorHandler(ex)
        Finally
            SetButtons()
        End Try
    End Sub
#End Region

#Region "Select all button pressed"
    Private Sub BarButtonSelectAll_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonSelectAll.ItemClick
        Try
            AllDetailed(True)
        Catch ex As Exception
            HostingEnvironment.ErrorHandler(ex)
        End Try
        SetButtons()
    End Sub
#End Region

#Region "Deselect all button pressed"
    Private Sub BarButtonUnselectAll_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonUnselectAll.ItemClick
        Try
            AllDetailed(False)
        Catch ex As Exception
            HostingEnvironment.ErrorHandler(ex)
        End Try
        SetButtons()
    End Sub
#End Region

    Private Sub BarButtonHelp_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonHelp.ItemClick
        Try
            HostingEnvironment.ShowHelp("AdminTools_ImportData")
        Catch ex As Exception
            HostingEnvironment.ErrorHandler(ex)
        End Try
    End Sub

#Region "Import data button pressed"
    ''' <summary>
    ''' Collects the selected rows in file order, switches to State 2 and starts the background
    ''' import. The worker receives its own list, so later selection changes cannot alter the
    ''' running batch.
    ''' </summary>
    Private Sub BarButtonImport_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonImport.ItemClick
        Try
            Dim rows As New List(Of ContentRow)
            For i = 0 To FileContent.Count - 1
                Dim row = FileContent.Item(i)
                If Selected(row) Then
                    rows.Add(row)
                End If
            Next
            State = 2
            SetButtons()

            ' PreserveState wins over MakeRegistered. MakeDraft is the fallback, also when
            ' all three items are unchecked.
            If BarCheckItemPreserveState.IsChecked Then
                DocImportMode = Exchange.ImportMode.PreserveState
            ElseIf BarCheckItemReregisterAll.IsChecked Then
                DocImportMode = Exchange.ImportMode.MakeRegistered
            Else
                DocImportMode = Exchange.ImportMode.MakeDraft
            End If
            ' RunWorkerAsync returns at once. State goes back to 1 only in
            ' worker_RunWorkerCompleted.
            worker.RunWorkerAsync(rows)
        Catch ex As Exception
            HostingEnvironment.ErrorHandler(ex)
        End Try
        SetButtons()
    End Sub

    ''' <summary>
    ''' Runs on the worker thread. Each row is imported in its own transaction, so a failure rolls
    ''' back only that row and the loop goes on to the next.
    ''' </summary>
    Private Sub worker_DoWork(sender As Object, e As ComponentModel.DoWorkEventArgs) Handles worker.DoWork
        ' Sets this worker thread's culture from the application setting before any import code
        ' runs on it.
        SettingsHelper.SetCurrentThreadCulture(SettingsHelper.GetCurrentCultureName(False))

        ImportedCount = 0
        ImportErrorsCount = 0
        Dim processed As Integer = 0
        For Each row In CType(e.Argument, List(Of ContentRow))
            Try
                processed += 1
                localBOS.BeginTrans()
                row.Item.Import(localBOS, DocImportMode)
                localBOS.CommitTrans()
                row.State = 1
                ' Clears any exception left from an earlier import attempt of the same row.
                row.Exception = Nothing
            Catch ex As Exception
                ' Rollback happens only if a transaction is still open, because the failure may
                ' come from BeginTrans or after CommitTrans.
                If localBOS.ActiveTrans Then
                    localBOS.RollBackTrans()
                End If

                row.Exception = ex
                row.State = 2
            Finally
                ' Invoke blocks until RowProcessed finishes on the UI thread, so counters and grid
                ' rows are updated in step with each row. Input priority keeps the window
                ' responsive to user input.
                Me.Dispatcher.Invoke(New Action(Of ContentRow, Integer, Integer)(AddressOf RowProcessed), Windows.Threading.DispatcherPriority.Input, row, CType(e.Argument, List(Of ContentRow)).Count, processed)
            End Try

        Next
    End Sub

    ''' <summary>
    ''' Raised on the UI thread after the last row. ImportedCount and ImportErrorsCount hold the
    ''' totals counted by RowProcessed.
    ''' </summary>
    Private Sub worker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles worker.RunWorkerCompleted
        If ImportErrorsCount = 0 Then
            MessageBox.Show(Core.Resources.ImportSuccessfullyCompleted, Settings.HostingEnvironment.ApplicationName, MessageBoxButton.OK, MessageBoxImage.None, MessageBoxResult.None, Me)
        Else
            MessageBox.Show(String.Format(Core.Resources.ImportCompletedWithErrors, ImportedCount, ImportErrorsCount), Settings.HostingEnvironment.ApplicationName, MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.None, Me)
        End If
        State = 1
        SetButtons()
    End Sub

    ''' <summary>
    ''' UI-thread half of each import step: counts the result, updates the progress bar and
    ''' refreshes the row, the details pane and the row's summary line.
    ''' </summary>
    Private Sub RowProcessed(ByVal row As ContentRow, ByVal total As Integer, ByVal processed As Integer)
        Try
            If row.Exception Is Nothing Then
                ImportedCount += 1
            Else
                ImportErrorsCount += 1
            End If

            ' Number - 1 is the row's index in FileContent, because Open numbered the rows from 1
            ' in list order.
            Dim rowHandle As Integer = FileContentGrid.GetRowHandleByListIndex(row.Number - 1)

            ' Percentage of the batch done, e.g. 3 processed of 12 gives 25.
            BarEditItemImportProgress.EditValue = (processed / total) * 100
            FileContentGrid.RefreshRow(rowHandle)
            RefreshDetails()
            SummarizedContentGridRefershRow(row.TypeName)
        Catch ex As Exception
            HostingEnvironment.ErrorHandler(ex)
        End Try
    End Sub

#End Region

#Region "Export selected button pressed"
    ''' <summary>
    ''' Writes the selected rows, in file order, to a new XML file under a single Exchange root
    ''' element. A row whose import failed is followed by an XML comment with its error text.
    ''' </summary>
    Private Sub BarButtonSave_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonSave.ItemClick
        Try
            Dim Dialog As New Microsoft.Win32.SaveFileDialog
            Dim key As Microsoft.Win32.RegistryKey
            key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SettingsHelper.RegistryKey, False)
            If key IsNot Nothing Then
                Dialog.InitialDirectory = DirectCast(key.GetValue("ExportDirectory", IO.Directory.GetCurrentDirectory), String)
            End If
            If key Is Nothing OrElse Not IO.Directory.Exists(Dialog.InitialDirectory) Then
                Dialog.InitialDirectory = IO.Directory.GetCurrentDirectory()
            End If
            If key IsNot Nothing Then key.Close()

            Dialog.DefaultExt = ".xml" ' Default file extension
            Dialog.Filter = "XML Files (.xml)|*.xml" ' Filter files by extension
            ' The suggested file name ends with a month, day, hour and minute timestamp, so
            ' repeated exports do not suggest the same name.
            Dialog.FileName = "FromImportWindow_" & Format(Date.Now, "MMdd_HHmm")
            If Dialog.ShowDialog().GetValueOrDefault = True Then
                Dim filename = Dialog.FileName

                ' FileMode.Create overwrites an existing file of the same name.
                Using newFile As IO.FileStream = New IO.FileStream(filename, IO.FileMode.Create)
                    Dim writerSettings As New Xml.XmlWriterSettings
                    writerSettings.Encoding = System.Text.Encoding.UTF8
                    writerSettings.NamespaceHandling = Xml.NamespaceHandling.OmitDuplicates
                    writerSettings.Indent = True
                    Using w As Xml.XmlWriter = Xml.XmlWriter.Create(newFile, writerSettings)
                        w.WriteStartDocument()
                        w.WriteStartElement("Exchange", "http://www.vendor.example/Accountant/6.0")

                        For Each row In FileContent
                            If Me.Selected(row) Then
                                Me.EP.Serialize(row.Item, w)
                                ' The error comment goes after the serialized item, so the error
                                ' text stays next to the data it belongs to.
                                If row.Exception IsNot Nothing Then
                                    w.WriteComment(row.ExceptionToString)
                                End If
                            End If
                        Next

                        w.WriteEndElement()
                        w.WriteEndDocument()

                        w.Flush()
                    End Using
                End Using

                ' The export directory is stored only after the file has been written.
                key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(SettingsHelper.RegistryKey)
                key.SetValue("ExportDirectory", IO.Path.GetDirectoryName(filename))
                key.Close()
            End If
            Mouse.OverrideCursor = Nothing
        Catch ex As Exception
            HostingEnvironment.ErrorHandler(ex)
        Finally
            SetButtons()
        End Try
    End Sub
#End Region

#Region "Save document state checheds"
    ''' <summary>
    ''' The three document modes act as a radio group. Checking one clears the other two, while
    ''' unchecking leaves all three clear.
    ''' </summary>
    Private Sub BarCheckItemPreserveState_CheckedChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarCheckItemPreserveState.CheckedChanged
        If BarCheckItemPreserveState.IsChecked Then
            BarCheckItemRegistredMakeDraft.IsChecked = False
            BarCheckItemReregisterAll.IsChecked = False
        End If
    End Sub

    Private Sub BarCheckItemRegistredMakeDraft_CheckedChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarCheckItemRegistredMakeDraft.CheckedChanged
        If BarCheckItemRegistredMakeDraft.IsChecked Then
            BarCheckItemPreserveState.IsChecked = False
            BarCheckItemReregisterAll.IsChecked = False
        End If
    End Sub

    Private Sub BarCheckItemReregisterAll_CheckedChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarCheckItemReregisterAll.CheckedChanged
        If BarCheckItemReregisterAll.IsChecked Then
            BarCheckItemPreserveState.IsChecked = False
            BarCheckItemRegistredMakeDraft.IsChecked = False
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Stores settings when the user moves the quick access toolbar, detected as a change from the
    ''' last known position. Changes made during RestoreSettings are ignored.
    ''' </summary>
    Private Sub Ribbon_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Ribbon.SizeChanged
        If mRestoringSettings = False Then
            Dim bNeedStore As Boolean = False
            If mRibbonToolbarShowAbove Then
                bNeedStore = Ribbon.ToolbarShowMode <> DevExpress.Xpf.Ribbon.RibbonQuickAccessToolbarShowMode.ShowAbove
            Else
                bNeedStore = Ribbon.ToolbarShowMode <> DevExpress.Xpf.Ribbon.RibbonQuickAccessToolbarShowMode.ShowBelow
            End If
            If bNeedStore Then
                StoreSettings()
            End If
            mRibbonToolbarShowAbove = Ribbon.ToolbarShowMode = DevExpress.Xpf.Ribbon.RibbonQuickAccessToolbarShowMode.ShowAbove
        End If
    End Sub

    ''' <summary>
    ''' Supplies the unbound selection checkbox from SelectedRows. A read also refreshes the row's
    ''' summary line, so the type's tri-state box follows the detail checkboxes.
    ''' </summary>
    Private Sub FileContentGrid_CustomUnboundColumnData(ByVal sender As Object, ByVal e As GridColumnDataEventArgs) Handles FileContentGrid.CustomUnboundColumnData
        Dim r As ContentRow = FileContent.Item(e.ListSourceRowIndex)
        If e.IsGetData Then
            e.Value = Me.Selected(r)
            SummarizedContentGridRefershRow(r.TypeName)
        End If
        ' User edits are ignored during an import, so the batch and the displayed selection stay
        ' consistent.
        If e.IsSetData AndAlso State <> 2 Then
            Me.Selected(r) = DirectCast(e.Value, Boolean)
            StatusBarSelected.Content = SelectedRows.Count
            SetButtons()
        End If
    End Sub

    ''' <summary>
    ''' This event also has GridViewFocusedRowHandleChanged attached, so a focus change updates both
    ''' the details pane and the status bar.
    ''' </summary>
    Private Sub FileContentGridView_FocusedRowHandleChanged(sender As Object, e As DevExpress.Xpf.Grid.FocusedRowHandleChangedEventArgs) Handles FileContentGridView.FocusedRowHandleChanged
        RefreshDetails()
    End Sub

    Private Sub GridViewFocusedRowHandleChanged(sender As Object, e As DevExpress.Xpf.Grid.FocusedRowHandleChangedEventArgs) Handles SummarizedContentGridView.FocusedRowHandleChanged, FileContentGridView.FocusedRowHandleChanged
        RowChanged(CType(sender, TableView))
    End Sub

    Private Sub GridViewGotFocus(sender As Object, e As RoutedEventArgs) Handles SummarizedContentGridView.GotFocus, FileContentGridView.GotFocus
        RowChanged(CType(sender, TableView))
    End Sub

    Private Sub GridViewLostFocus(sender As Object, e As RoutedEventArgs) Handles SummarizedContentGridView.LostFocus, FileContentGridView.LostFocus
        StatusBarCurrentRow.Content = ""
    End Sub

    ''' <summary>
    ''' Keyboard selection: Insert or Space toggles the focused row and moves down, * inverts every
    ''' visible row, + selects all and - deselects all.
    ''' </summary>
    Private Sub FileContentGridView_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles FileContentGridView.KeyDown
        If e.Key = Key.Insert Or e.Key = Key.Space Then
            Dim handle As Integer = FileContentGridView.FocusedRowHandle
            Dim row As ContentRow = FileContentGridView.Grid.CurrentItem
            If row IsNot Nothing Then
                Selected(row) = Not Selected(row)
                FileContentGrid.RefreshRow(handle)
                SummarizedContentGridRefershRow(row.TypeName)
                FileContentGridView.MoveNextRow()
                StatusBarSelected.Content = SelectedRows.Count
            End If
            e.Handled = True
        ElseIf e.Key = Key.Multiply Then
            Dim RowVisibleIndex As Integer
            Dim handle As Integer
            Dim row As ContentRow
            For RowVisibleIndex = 0 To FileContentGrid.VisibleRowCount - 1
                handle = FileContentGrid.GetRowHandleByVisibleIndex(RowVisibleIndex)
                row = FileContentGrid.GetRow(handle)
                ' Toggles each visible row on its own, e.g. rows 1 and 2 of which only 1 was
                ' selected end with only 2 selected.
                Selected(row) = Not Selected(row)
            Next
            FileContentGrid.RefreshData()
            SummarizedContentGrid.RefreshData()
            StatusBarSelected.Content = SelectedRows.Count
            e.Handled = True
        ElseIf e.Key = Key.OemPlus Or e.Key = Key.Add Then
            AllDetailed(True)
            e.Handled = True
        ElseIf e.Key = Key.OemMinus Or e.Key = Key.Subtract Then
            AllDetailed(False)
            e.Handled = True
        End If
        SetButtons()
    End Sub

#Region " Summarized Content Grid "
    ''' <summary>
    ''' Computes the summary columns from the detail rows on every read, so counts never go stale.
    ''' The checkbox is True when all of a type's rows are selected, False when none are, and
    ''' indeterminate otherwise, e.g. 2 of 5 gives Nothing.
    ''' </summary>
    Private Sub SummarizedContentGrid_CustomUnboundColumnData(ByVal sender As Object, ByVal e As GridColumnDataEventArgs) Handles SummarizedContentGrid.CustomUnboundColumnData
        Dim row As SummarizedContentRow = SummarizedContent.Item(e.ListSourceRowIndex)
        If e.IsGetData Then
            Dim tc, sc, ic, ec As Integer
            SumByTypeName(row.TypeName, tc, sc, ic, ec)
            If e.Column Is SummarizedSelected Then
                If tc = sc Then
                    e.Value = True
                ElseIf sc = 0 Then
                    e.Value = False
                Else
                    e.Value = Nothing
                End If
            ElseIf e.Column Is CountColumn Then
                e.Value = tc
            ElseIf e.Column Is CountSelectedColumn Then
                e.Value = sc
            ElseIf e.Column Is ImportedColumn Then
                e.Value = ic
            ElseIf e.Column Is ErrorsColumn Then
                e.Value = ec
            End If

        ElseIf State <> 2 Then
            If e.Column Is SummarizedSelected Then
                Dim v As Boolean = DirectCast(e.Value, Boolean)
                SetSummarizedSelected(row.TypeName, v)
                StatusBarSelected.Content = SelectedRows.Count
                SetButtons()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Space or Insert on a type selects all its rows unless all are already selected, in which
    ''' case it clears them. For example, 3 of 5 selected becomes 5 of 5, and 5 of 5 becomes 0.
    ''' </summary>
    Private Sub SummarizedContentGrid_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles SummarizedContentGrid.KeyDown
        If e.Key = Key.Insert Or e.Key = Key.Space Then
            Dim handle As Integer = SummarizedContentGridView.FocusedRowHandle
            Dim row As SummarizedContentRow = SummarizedContentGridView.Grid.CurrentItem
            If row IsNot Nothing Then
                Dim tc, sc, ic, ec As Integer
                SumByTypeName(row.TypeName, tc, sc, ic, ec)
                SetSummarizedSelected(row.TypeName, tc <> sc)
                SummarizedContentGridView.MoveNextRow()
                StatusBarSelected.Content = SelectedRows.Count
            End If
            e.Handled = True
        ElseIf e.Key = Key.Multiply Then
            Dim RowVisibleIndex As Integer
            Dim handle As Integer
            Dim row As SummarizedContentRow
            ' * applies the same rule to each visible type separately, so mixed types become fully
            ' selected and fully selected types become clear.
            For RowVisibleIndex = 0 To SummarizedContentGrid.VisibleRowCount - 1
                handle = SummarizedContentGrid.GetRowHandleByVisibleIndex(RowVisibleIndex)
                row = SummarizedContentGrid.GetRow(handle)
                Dim tc, sc, ic, ec As Integer
                SumByTypeName(row.TypeName, tc, sc, ic, ec)
                SetSummarizedSelected(row.TypeName, tc <> sc)
            Next
            StatusBarSelected.Content = SelectedRows.Count
            e.Handled = True
        ElseIf e.Key = Key.OemPlus Or e.Key = Key.Add Then
            AllDetailed(True)
            e.Handled = True
        ElseIf e.Key = Key.OemMinus Or e.Key = Key.Subtract Then
            AllDetailed(False)
            e.Handled = True
        End If
        SetButtons()
    End Sub
#End Region

    ''' <summary>
    ''' Grouping key and display caption for one line of the summary grid.
    ''' </summary>
    Private Class SummarizedContentRow
        Public Property TypeName As String
        Public Property TypeCaption As String
    End Class

    ''' <summary>
    ''' A parse result with a 1-based position in the file and an import state (0 not processed, 1
    ''' imported, 2 failed). Importing fills its Exception and State, and the grid shows them.
    ''' </summary>
    Private Class ContentRow
        Inherits Exchange.ParseResult
        Implements DXErrorProvider.IDXDataErrorInfo

        Public Sub New(ByVal pr As Exchange.ParseResult, ByVal number As Integer)
            Me.Item = pr.Item
            Me.Caption = pr.Caption
            Me.LineNumber = pr.LineNumber
            Me.LinePosition = pr.LinePosition
            Me.Number = number
            ' Every parsed row starts as not processed.
            Me.State = 0
        End Sub

        Public Property Number As Integer
        Public Property State As Integer

        Public ReadOnly Property StateName As String
            Get
                Select Case State
                    Case 1 : Return Core.Resources.Imported
                    Case 2 : Return Core.Resources.ErrorWord
                    Case Else : Return Core.Resources.NotProcessed
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Rows are grouped by the runtime class name of the parsed item. A row without an item has
        ''' a Nothing type name and forms its own group.
        ''' </summary>
        Public ReadOnly Property TypeName As String
            Get
                If Item Is Nothing Then
                    Return Nothing
                Else
                    Return Item.GetType.Name
                End If
            End Get
        End Property

        ''' <summary>
        ''' Marks a failed row as a critical error, so the grid shows an error indicator on it.
        ''' </summary>
        Private Sub DXErrorProvider_IDXDataErrorInfo_GetError(ByVal info As DXErrorProvider.ErrorInfo) Implements DXErrorProvider.IDXDataErrorInfo.GetError
            If Me.State = 2 Then
                info.ErrorType = DXErrorProvider.ErrorType.Critical
                info.ErrorText = Core.Resources.ErrorWord
            End If
        End Sub
        ''' <summary>
        ''' No property-level errors are reported; the error applies to the whole row.
        ''' </summary>
        Private Sub DXErrorProvider_IDXDataErrorInfo_GetPropertyError(ByVal propertyName As String, ByVal info As DXErrorProvider.ErrorInfo) Implements DXErrorProvider.IDXDataErrorInfo.GetPropertyError
        End Sub
    End Class
End Class
