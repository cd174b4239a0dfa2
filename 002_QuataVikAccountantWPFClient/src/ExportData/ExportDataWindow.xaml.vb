' Lets the user tick which reference-data sets to export and then writes all of them into one XML
' file. Pressing Start asks for a target file, opens a FileStream and XmlWriter, locks the
' selection and starts a BackgroundWorker. DoWork walks the rows in list order, has an
' ExportDataProcessor write each selected set, and pushes icon and counter refreshes to the UI
' thread through synchronous Dispatcher.Invoke calls. Those calls find the current row through the
' shared ExportDataIndex. RunWorkerCompleted ends the XML document and closes the writer and
' stream. InnerState decides whether Start begins a run or closes the dialog, and whether the
' window may close.
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Threading
Imports System.Xml
Imports QuataVik.Accountant.BusinessObjects.ExportData
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports DevExpress.Xpf.Editors.Settings
Imports Microsoft.Win32


Namespace ExportData
    Public Class ExportDataWindow
        ''' <summary>
        ''' Backs the grid and is read by the worker thread; list indexes here are the ones
        ''' ExportDataIndex refers to.
        ''' </summary>
        Private ExportDataRows As BindingList(Of ExportDataRow)
        ''' <summary>
        ''' Declared WithEvents so the DoWork and RunWorkerCompleted handlers below are attached to
        ''' it.
        ''' </summary>
        Private WithEvents worker As BackgroundWorker
        ''' <summary>
        ''' Replaced by a new instance at the start of each DoWork run; WithEvents lets
        ''' Processor_IntegrityError receive its progress event.
        ''' </summary>
        Private WithEvents Processor As ExportDataProcessor
        ''' <summary>
        ''' Opened in StartButton_Click on top of FS and closed, together with FS, in
        ''' worker_RunWorkerCompleted.
        ''' </summary>
        Private XmlWriter As XmlWriter
        Private FS As FileStream
        ''' <summary>
        ''' Doubles as the DoWork loop variable; because every Dispatcher.Invoke blocks the worker,
        ''' the UI-thread refresh methods read the index of the row currently being exported.
        ''' </summary>
        Private ExportDataIndex As Integer
        ''' <summary>
        ''' Moves from None to Checking when a run starts and to FinishedOk when it completes;
        ''' CancelPressed sets Canceled only outside a run.
        ''' </summary>
        Private InnerState As ExportDataRowState
        Private Property HelpId As String


        Public Sub New()
            InitializeComponent()
            Owner = Settings.HostingEnvironment
            Title = Core.Resources.ExportData
            HelpId = "AdminTools_ExportData"
            Data.Header = Core.Resources.NameOfDirectories
            ProgressCount.Header = Core.Resources.RepCount
            ExportDataRows = ExportDataRow.GetList
            ExportDataRowsGrid.ItemsSource = ExportDataRows
            ExportDataRowsView.AllowMoveColumnToDropArea = False
            ExportDataRowsView.IsColumnMenuEnabled = False
            ' Sorting is switched off for the view and then allowed again only on the first
            ' column.
            ExportDataRowsView.AllowSorting = False
            ExportDataRowsGrid.Columns(0).AllowSorting = DevExpress.Utils.DefaultBoolean.True
            StartButton.Content = Core.Resources.Ok
            CancelButton.Content = Core.Resources.Cancel
            worker = New BackgroundWorker()
            InnerState = ExportDataRowState.None
            ' Stays disabled until CalculateStartButtonState finds a ticked row.
            StartButton.IsEnabled = False
            FontFamily = New System.Windows.Media.FontFamily(Settings.GetFontFamily(False))
            FontSize = Settings.HostingEnvironment.FontSize
        End Sub

        Private Sub ExportDataWindow_Activated(sender As Object, e As EventArgs) Handles Me.Activated
            ' Gives the grid focus so the view's PreviewKeyDown shortcuts work without a click
            ' first.
            ExportDataRowsGrid.Focus()
        End Sub

        Private Sub ExportDataRowsView_CellValueChanging(ByVal sender As Object, ByVal e As DevExpress.Xpf.Grid.CellValueChangedEventArgs) Handles ExportDataRowsView.CellValueChanging
            ' For a checkbox cell the edit is committed at once, so row.Selected already holds the
            ' new value when CalculateStartButtonState reads it.
            If TypeOf e.Column.EditSettings Is CheckEditSettings Then
                ExportDataRowsView.CommitEditing()
                ExportDataRowsGrid.RefreshRow(e.RowHandle)
                CalculateStartButtonState()
            End If
        End Sub

        Private Sub CalculateStartButtonState()
            ' Stops at the first ticked row; with no rows or none ticked, Start ends up disabled.
            For Each CheckBalanceRow As ExportDataRow In ExportDataRows
                If CheckBalanceRow.Selected Then
                    StartButton.IsEnabled = True
                    Exit Sub
                End If
            Next
            StartButton.IsEnabled = False
        End Sub

        Private Sub CancelButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles CancelButton.Click
            CancelPressed()
        End Sub

        Private Sub ExportDataRowsGrid_CustomUnboundColumnData(sender As Object, e As DevExpress.Xpf.Grid.GridColumnDataEventArgs) Handles ExportDataRowsGrid.CustomUnboundColumnData
            ' The icon column is unbound, so the grid asks for its value; ListSourceRowIndex
            ' indexes ExportDataRows directly, whatever the grid's display order.
            If e.Column.FieldName = "IconUnbound" Then
                If e.IsGetData Then
                    Dim row As ExportDataRow = ExportDataRows(e.ListSourceRowIndex)
                    e.Value = GetInnerImage(row.State)
                End If
            End If
        End Sub

        Private Function GetInnerImage(state As ExportDataRowState) As System.Windows.Media.ImageSource
            ' None, and any state not listed here, gives no icon.
            If state = ExportDataRowState.FinishedOk Then
                Return Settings.GetImage("accept_16.png", False, "")
            ElseIf state = ExportDataRowState.FinishedError Then
                Return Settings.GetImage("error_16.png", False, "")
            ElseIf state = ExportDataRowState.Checking Then
                Return Settings.GetImage("widgets_16.png", False, "")
            ElseIf state = ExportDataRowState.Canceled Then
                Return Settings.GetImage("warning_16.png", False, "")
            Else
                Return Nothing
            End If
        End Function

        Private Sub ExportDataRowsView_ColumnHeaderClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Grid.ColumnHeaderClickEventArgs) Handles ExportDataRowsView.ColumnHeaderClick
            ' Clicking the Selected header inverts every tick instead of sorting; nothing happens
            ' when the grid shows no rows.
            If e.Column.FieldName = "Selected" AndAlso ExportDataRowsGrid.VisibleRowCount <> 0 Then
                InvertSelection()
                e.Handled = True
            End If
        End Sub

        Private Sub InvertSelection()
            ' AllowEditing is set to False when a run starts, so selection changes are ignored
            ' during and after an export.
            If Selected.AllowEditing <> DevExpress.Utils.DefaultBoolean.False Then
                For i = 0 To ExportDataRows.Count - 1
                    Dim row As ExportDataRow = ExportDataRows(i)
                    row.Selected = Not row.Selected
                Next
                ExportDataRowsView.CommitEditing()
                ' RefreshData rather than RefreshRow because every row may have changed.
                ExportDataRowsGrid.RefreshData()
                CalculateStartButtonState()
            End If
        End Sub

        Private Sub SelectOrDeselectAll(IsSelect As Boolean)
            ' Same guard as InvertSelection; IsSelect True ticks every row, False clears them all.
            If Selected.AllowEditing <> DevExpress.Utils.DefaultBoolean.False Then
                For i = 0 To ExportDataRows.Count - 1
                    ExportDataRows(i).Selected = IsSelect
                Next
                ExportDataRowsView.CommitEditing()
                ExportDataRowsGrid.RefreshData()
                CalculateStartButtonState()
            End If
        End Sub

        Private Sub View_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles ExportDataRowsView.PreviewKeyDown
            Try
                ' Escape and F1 act only without modifier keys; *, + and - work from the numeric
                ' keypad or the main keyboard with any modifiers.
                If Keyboard.Modifiers = ModifierKeys.None AndAlso e.Key = Key.Escape Then
                    CancelPressed()
                    e.Handled = True
                ElseIf e.Key = Key.Multiply Then
                    InvertSelection()
                    e.Handled = True
                ElseIf e.Key = Key.OemPlus OrElse e.Key = Key.Add Then
                    SelectOrDeselectAll(True)
                    e.Handled = True
                ElseIf e.Key = Key.OemMinus OrElse e.Key = Key.Subtract Then
                    SelectOrDeselectAll(False)
                    e.Handled = True
                ElseIf Keyboard.Modifiers = ModifierKeys.None AndAlso e.Key = Key.F1 Then
                    HelpProvider.Show(HelpId)
                    e.Handled = True
                End If
            Catch ex As Exception
                Settings.ErrorHandler(ex)
            End Try
        End Sub

        Private Sub CancelPressed()
            ' During a run the Checking state is kept so the Closing handler still refuses to
            ' close; the worker itself is not stopped here.
            If InnerState <> ExportDataRowState.Checking Then
                InnerState = ExportDataRowState.Canceled
            End If
            DialogResult = False
        End Sub

        Private Sub StartButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles StartButton.Click
            Try
                ' In None a press starts an export, in FinishedOk it closes the dialog with True,
                ' and in any other state it does nothing.
                If InnerState = ExportDataRowState.None Then
                    Dim FileName As String = GetFileNameForExportToXML()
                    ' A cancelled save dialog or a failure in it returns an empty string, so
                    ' nothing is started.
                    If Not String.IsNullOrWhiteSpace(FileName) Then
                        Mouse.OverrideCursor = Cursors.Wait

                        ' FileMode.Create replaces an existing file of the same name.
                        FS = New FileStream(FileName, FileMode.Create)
                        Dim Settings As XmlWriterSettings = New XmlWriterSettings With {
                            .Encoding = Encoding.UTF8,
                            .NamespaceHandling = NamespaceHandling.OmitDuplicates,
                            .Indent = True
                        }
                        XmlWriter = XmlWriter.Create(FS, Settings)

                        StartButton.IsEnabled = False
                        ' Locks the checkbox column so row selection cannot change while the
                        ' worker reads it.
                        Selected.AllowEditing = DevExpress.Utils.DefaultBoolean.False
                        CancelButton.IsEnabled = False
                        ' Set before RunWorkerAsync so that the Closing handler already blocks
                        ' closing once the worker is running.
                        InnerState = ExportDataRowState.Checking
                        worker.RunWorkerAsync()
                    End If
                ElseIf InnerState = ExportDataRowState.FinishedOk Then
                    DialogResult = True
                End If
            Catch ex As Exception
                ' Restores the normal cursor because RunWorkerCompleted, which normally does this,
                ' will not run after a failure here.
                Mouse.OverrideCursor = Nothing
                Settings.ErrorHandler(ex)
            End Try
        End Sub

        Private Sub worker_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs) Handles worker.DoWork
            ' Applies the application's culture to the worker thread, so culture-sensitive
            ' formatting during the export follows that setting.
            SettingsHelper.SetCurrentThreadCulture(Settings.GetCurrentCultureName(False))
            ' The document start is written once, just before the first ticked row, so rows that
            ' are not ticked write nothing.
            Dim FirstTimeFlag As Boolean = True
            Processor = New ExportDataProcessor(Main.BOS, XmlWriter)
            For ExportDataIndex = 0 To ExportDataRows.Count - 1
                Dim row As ExportDataRow = ExportDataRows(ExportDataIndex)
                If row.Selected Then
                    row.State = ExportDataRowState.Checking
                    ' Invoke waits until the UI thread has redrawn the row, so the row's state and
                    ' ExportDataIndex cannot move on in between.
                    Me.Dispatcher.Invoke(New Action(AddressOf RefreshIcon), DispatcherPriority.Normal)
                    Try
                        If FirstTimeFlag Then
                            Processor.StartWriteDocument()
                            FirstTimeFlag = False
                        End If
                        ' Each case calls the matching processor method and passes the enum
                        ' value's name as a string; a value with no case here writes nothing but
                        ' is still marked finished.
                        Select Case row.ExportData
                            Case Global.QuataVik.Accountant.WPFClient.ExportData.ExportDataRows.Currencies
                                Processor.RunExportCurrencies(Global.QuataVik.Accountant.WPFClient.ExportData.ExportDataRows.Currencies.ToString)
                            Case Global.QuataVik.Accountant.WPFClient.ExportData.ExportDataRows.ExchangeRates
                                Processor.RunExportExchangeRates(Global.QuataVik.Accountant.WPFClient.ExportData.ExportDataRows.ExchangeRates.ToString)
                            Case Global.QuataVik.Accountant.WPFClient.ExportData.ExportDataRows.ChartOfAccounts
                                Processor.RunExportChartOfAccounts(Global.QuataVik.Accountant.WPFClient.ExportData.ExportDataRows.ChartOfAccounts.ToString)
                            Case Global.QuataVik.Accountant.WPFClient.ExportData.ExportDataRows.PartGroups
                                Processor.RunExportPartGroups(Global.QuataVik.Accountant.WPFClient.ExportData.ExportDataRows.PartGroups.ToString)
                            Case Global.QuataVik.Accountant.WPFClient.ExportData.ExportDataRows.Partners
                                Processor.RunExportPartners(Global.QuataVik.Accountant.WPFClient.ExportData.ExportDataRows.Partners.ToString)
                            Case Global.QuataVik.Accountant.WPFClient.ExportData.ExportDataRows.QntUnits
                                Processor.RunExportQntUnits(Global.QuataVik.Accountant.WPFClient.ExportData.ExportDataRows.QntUnits.ToString)
                            Case Global.QuataVik.Accountant.WPFClient.ExportData.ExportDataRows.MaterGrps
                                Processor.RunExportMaterGrps(Global.QuataVik.Accountant.WPFClient.ExportData.ExportDataRows.MaterGrps.ToString)
                            Case Global.QuataVik.Accountant.WPFClient.ExportData.ExportDataRows.Materials
                                Processor.RunExportMaterials(Global.QuataVik.Accountant.WPFClient.ExportData.ExportDataRows.Materials.ToString)
                            Case Global.QuataVik.Accountant.WPFClient.ExportData.ExportDataRows.MTPriceList
                                Processor.RunExportMTPriceList(Global.QuataVik.Accountant.WPFClient.ExportData.ExportDataRows.MTPriceList.ToString)
                            Case Global.QuataVik.Accountant.WPFClient.ExportData.ExportDataRows.Storages
                                Processor.RunExportStorages(Global.QuataVik.Accountant.WPFClient.ExportData.ExportDataRows.Storages.ToString)
                            Case Global.QuataVik.Accountant.WPFClient.ExportData.ExportDataRows.Services
                                Processor.RunExportServices(Global.QuataVik.Accountant.WPFClient.ExportData.ExportDataRows.Services.ToString)
                            Case Global.QuataVik.Accountant.WPFClient.ExportData.ExportDataRows.ServPriceList
                                Processor.RunExportServPriceList(Global.QuataVik.Accountant.WPFClient.ExportData.ExportDataRows.ServPriceList.ToString)
                            Case Global.QuataVik.Accountant.WPFClient.ExportData.ExportDataRows.Banks
                                Processor.RunExportBanks(Global.QuataVik.Accountant.WPFClient.ExportData.ExportDataRows.Banks.ToString)
                            Case Global.QuataVik.Accountant.WPFClient.ExportData.ExportDataRows.AccountInBanks
                                Processor.RunExportAccountInBanks(Global.QuataVik.Accountant.WPFClient.ExportData.ExportDataRows.AccountInBanks.ToString)
                            Case Global.QuataVik.Accountant.WPFClient.ExportData.ExportDataRows.Cashes
                                Processor.RunExportCashes(Global.QuataVik.Accountant.WPFClient.ExportData.ExportDataRows.Cashes.ToString)
                            Case Global.QuataVik.Accountant.WPFClient.ExportData.ExportDataRows.Countries
                                Processor.RunExportCountries(Global.QuataVik.Accountant.WPFClient.ExportData.ExportDataRows.Countries.ToString)
                            Case Global.QuataVik.Accountant.WPFClient.ExportData.ExportDataRows.Departments
                                Processor.RunExportDepartments(Global.QuataVik.Accountant.WPFClient.ExportData.ExportDataRows.Departments.ToString)
                            Case Global.QuataVik.Accountant.WPFClient.ExportData.ExportDataRows.Employees
                                Processor.RunExportEmployees(Global.QuataVik.Accountant.WPFClient.ExportData.ExportDataRows.Employees.ToString)
                            Case Global.QuataVik.Accountant.WPFClient.ExportData.ExportDataRows.Formulas
                                Processor.RunExportFormulas(Global.QuataVik.Accountant.WPFClient.ExportData.ExportDataRows.Formulas.ToString)
                            Case Global.QuataVik.Accountant.WPFClient.ExportData.ExportDataRows.AccCorrs
                                Processor.RunExportAccCorrs(Global.QuataVik.Accountant.WPFClient.ExportData.ExportDataRows.AccCorrs.ToString)
                            Case Global.QuataVik.Accountant.WPFClient.ExportData.ExportDataRows.Patterns
                                Processor.RunExportPatterns(Global.QuataVik.Accountant.WPFClient.ExportData.ExportDataRows.Patterns.ToString)
                            Case Global.QuataVik.Accountant.WPFClient.ExportData.ExportDataRows.StandartComments
                                Processor.RunExportStandartComments(Global.QuataVik.Accountant.WPFClient.ExportData.ExportDataRows.StandartComments.ToString)
                        End Select

                        ' The row's ErrorsCount decides the result: 0 gives FinishedOk with the
                        ' accept icon, while a count of 2 gives FinishedError with the error icon.
                        row.State = If(row.ErrorsCount = 0, ExportDataRowState.FinishedOk, ExportDataRowState.FinishedError)
                        Me.Dispatcher.Invoke(New Action(AddressOf RefreshIcon), DispatcherPriority.Normal)
                    Catch ex As Exception
                        ' An exception marks only this row Canceled (warning icon), and the loop
                        ' goes on with the next ticked row.
                        row.State = ExportDataRowState.Canceled
                        Me.Dispatcher.Invoke(New Action(AddressOf RefreshIcon), DispatcherPriority.Normal)
                        ' Routes the failure through the same UI-thread path as a progress event,
                        ' so it adds one to the row's counter.
                        Me.Dispatcher.Invoke(New Action(Of String, String)(AddressOf RefreshCurrentExportData), DispatcherPriority.Normal, New Object() {ex.Message, ex.StackTrace})
                    End Try
                End If
                row = Nothing
            Next
        End Sub

        Private Sub Processor_IntegrityError(Header As String, msg As String) Handles Processor.ExportDataProgressRowCounter
            ' Every progress event is forwarded to the UI thread, because RefreshCurrentExportData
            ' changes the row and the grid.
            Me.Dispatcher.Invoke(New Action(Of String, String)(AddressOf RefreshCurrentExportData), DispatcherPriority.Normal, New Object() {Header, msg})
        End Sub

        Private Sub RefreshCurrentExportData(Header As String, msg As String)
            ' Must run on the UI thread; the counter grows by one per call, so three progress
            ' events during the Partners row leave its ProgressCount at 3.
            Dim row As ExportDataRow = ExportDataRows(ExportDataIndex)
            row.ProgressCount += 1
            ' Converts the list index into the grid's row handle, which can differ from it.
            Dim RowHandle As Integer = ExportDataRowsGrid.GetRowHandleByListIndex(ExportDataIndex)
            ExportDataRowsGrid.RefreshRow(RowHandle)
        End Sub

        Private Sub RefreshIcon()
            ' Only redraws the current row, so a changed State shows up through the unbound icon
            ' column.
            Dim RowHandle As Integer = ExportDataRowsGrid.GetRowHandleByListIndex(ExportDataIndex)
            ExportDataRowsGrid.RefreshRow(RowHandle)
        End Sub

        Private Sub worker_RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs) Handles worker.RunWorkerCompleted
            ' Runs on the UI thread after DoWork and sets FinishedOk even when some rows failed,
            ' so the next Start press closes the dialog with True.
            InnerState = ExportDataRowState.FinishedOk
            CancelButton.IsEnabled = True
            StartButton.IsEnabled = True

            Try
                If XmlWriter IsNot Nothing Then
                    Try
                        ' Closes the outermost element that is still open and ends the document
                        ' before flushing to the stream.
                        XmlWriter.WriteEndElement()
                        XmlWriter.WriteEndDocument()
                        XmlWriter.Flush()
                    Catch ex As Exception
                        ' An error while ending the document is reported, and the nested Finally
                        ' blocks still close the writer and then the stream.
                        Settings.ErrorHandler(ex)
                    Finally
                        Try
                            XmlWriter.Close()
                        Finally
                            If FS IsNot Nothing Then
                                FS.Close()
                            End If
                        End Try
                    End Try
                End If
            Finally
                ' Restores the normal cursor set by StartButton_Click, whatever happened above.
                Mouse.OverrideCursor = Nothing
            End Try
        End Sub

        Private Sub CheckIntegrityWindow_Closing(ByVal sender As Object, ByVal e As ComponentModel.CancelEventArgs) Handles Me.Closing
            ' While the worker runs, every attempt to close is refused, whether it comes from
            ' Escape, the title bar or DialogResult. The window stays open until the run completes
            ' and its file has been closed.
            If InnerState = ExportDataRowState.Checking Then
                e.Cancel = True
            End If
        End Sub

        ''' <summary>
        ''' Returns the chosen path or an empty string when the dialog is cancelled or any exception
        ''' occurs, and remembers the chosen folder in the registry.
        ''' </summary>
        Private Function GetFileNameForExportToXML() As String
            Try
                Dim SFD As New SaveFileDialog()

                ' Opens the settings key read-only; it is Nothing when the key does not exist yet.
                Dim KeyCU As RegistryKey = Registry.CurrentUser.OpenSubKey(SettingsHelper.RegistryKey, False)
                If KeyCU IsNot Nothing Then
                    ' Uses the last export folder stored under ExportDirectory, or the current
                    ' directory if no value is stored.
                    SFD.InitialDirectory = KeyCU.GetValue("ExportDirectory", Directory.GetCurrentDirectory())
                End If
                ' Falls back to the current directory when the key is missing or the stored folder
                ' no longer exists.
                If KeyCU Is Nothing OrElse Not System.IO.Directory.Exists(SFD.InitialDirectory) Then
                    SFD.InitialDirectory = Directory.GetCurrentDirectory()
                End If
                If KeyCU IsNot Nothing Then
                    KeyCU.Close()
                End If

                ' Suggests a name built from "Export_" plus the current month, day, hour and
                ' minute in the pattern MMdd_HHmm.
                SFD.FileName = "Export_" & Format(DateTime.Now, "MMdd_HHmm")
                SFD.DefaultExt = ".xml"
                SFD.Filter = "XML Files (.xml)|*.xml"
                ' ShowDialog returns a nullable Boolean; a result of False or Nothing counts as
                ' cancelled.
                If SFD.ShowDialog() Then
                    Dim FileName As String = SFD.FileName
                    'grab the registry key in the current user area for writing
                    KeyCU = Registry.CurrentUser.CreateSubKey(SettingsHelper.RegistryKey)
                    KeyCU.SetValue("ExportDirectory", Path.GetDirectoryName(FileName))
                    KeyCU.Close()
                    Return FileName
                End If
            Catch ex As Exception
                Return ""
            End Try
            Return ""
        End Function

    End Class
End Namespace
