' Runs data integrity checks for the subsystems the user ticks, on a BackgroundWorker, and
' collects every error into a report. The worker loop sets SubSystemIndex and row states, then
' hands grid and progress updates to the UI thread through Dispatcher.Invoke. Because Invoke is
' synchronous, the UI handlers read the index the worker is still on. InnerState gives the start
' button two roles: it starts the run, and after the run it shows details. The report must be
' created before the worker starts, because error handlers write into it.
#Region "Imports"

Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports QuataVik.Accountant.BusinessObjects.Integrity
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports DevExpress.Xpf.Grid

#End Region

Namespace Integrity

    Public Class CheckIntegrityWindow

#Region "Fields"

        Dim SubSystemRows As BindingList(Of SubSystemRow)
        Dim ProgressRows As BindingList(Of ProgressRow)

#End Region

#Region "Properties"

        Private WithEvents worker As BackgroundWorker
        Private WithEvents Processor As CheckIntegrityProcessor
        ''' <summary>
        ''' The loop variable of worker_DoWork, read on the UI thread by RefreshIcon and
        ''' RefreshCurrentSubSystem to find the row being checked.
        ''' </summary>
        Private SubSystemIndex As Integer
        Private report As CheckIntegrityReport
        ''' <summary>
        ''' Moves from None to Checking to FinishedOk. FinishedOk here only means the run has ended,
        ''' whether or not errors were found.
        ''' </summary>
        Private InnerState As SubsystemRowState

        Private Property HelpId As String

#End Region

#Region "Subs & Functions"

        Public Sub New()
            ' This call is required by the designer.
            InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.
            Owner = Settings.HostingEnvironment
            Title = Core.Resources.DataIntegrityChecking
            HelpId = "AdminTools_DataIntegrity"


            SubSystem.Header = Core.Resources.SubSystem
            ErrorsCount.Header = Core.Resources.ImportErrorsCount

            SubSystemRows = SubSystemRow.GetList()
            SubSystemsGrid.ItemsSource = SubSystemRows
            SubSystemsView.AllowMoveColumnToDropArea = False
            SubSystemsView.IsColumnMenuEnabled = False
            SubSystemsView.AllowSorting = False

            StartButton.Content = Core.Resources.Ok
            CancelButton.Content = Core.Resources.Cancel

            ProgressRows = New BindingList(Of ProgressRow)
            ProgressGrid.ItemsSource = ProgressRows

            worker = New BackgroundWorker
            InnerState = SubsystemRowState.None

            FontFamily = New Windows.Media.FontFamily(Settings.GetFontFamily(False))
            FontSize = Settings.HostingEnvironment.FontSize
            Icon = Settings.GetImage("database_error_16.png", False, "")

        End Sub


        ''' <summary>
        ''' Commits a checkbox change at once so Selected holds the new value before the start
        ''' button state is recalculated.
        ''' </summary>
        Private Sub SubSystemsView_CellValueChanging(sender As Object, e As CellValueChangedEventArgs) Handles SubSystemsView.CellValueChanging
            If TypeOf e.Column.EditSettings Is DevExpress.Xpf.Editors.Settings.CheckEditSettings Then
                SubSystemsView.CommitEditing()
                SubSystemsGrid.RefreshRow(e.RowHandle)
                CalculateStartButtonState()
            End If
        End Sub

        ''' <summary>
        ''' The start button is enabled when at least one subsystem is selected, so a run never
        ''' starts with nothing ticked.
        ''' </summary>
        Private Sub CalculateStartButtonState()
            For Each current As SubSystemRow In SubSystemRows
                If current.Selected Then
                    StartButton.IsEnabled = True
                    Exit Sub
                End If
            Next

            StartButton.IsEnabled = False
        End Sub

        Private Sub CancelButton_Click(sender As Object, e As Windows.RoutedEventArgs) Handles CancelButton.Click
            CancelPressed()
        End Sub

        ''' <summary>
        ''' Supplies the unbound icon column from the row's State, indexing SubSystemRows directly
        ''' by list source index.
        ''' </summary>
        Private Sub SubSystemsGrid_CustomUnboundColumnData(sender As Object, e As GridColumnDataEventArgs) Handles SubSystemsGrid.CustomUnboundColumnData
            If e.Column.FieldName = "IconUnbound" Then
                If e.IsGetData Then
                    Dim CurrentSubSystem As SubSystemRow = SubSystemRows(e.ListSourceRowIndex)
                    e.Value = GetInnerImage(CurrentSubSystem.State)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Maps a row state to its status image. None gets no image, so unchecked rows show an
        ''' empty icon cell.
        ''' </summary>
        Private Function GetInnerImage(state As SubsystemRowState) As Windows.Media.ImageSource
            If state = SubsystemRowState.FinishedOk Then
                Return Settings.GetImage("accept_16.png", False, "")
            ElseIf state = SubsystemRowState.FinishedError Then
                Return Settings.GetImage("error_16.png", False, "")
            ElseIf state = SubsystemRowState.Checking Then
                Return Settings.GetImage("widgets_16.png", False, "")
            ElseIf state = SubsystemRowState.Canceled Then
                Return Settings.GetImage("warning_16.png", False, "")
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Escape with no modifier keys closes the dialog, the same as the Cancel button.
        ''' </summary>
        Private Sub View_PreviewKeyDown(sender As Object, e As Input.KeyEventArgs) Handles SubSystemsView.PreviewKeyDown, ProgressView.PreviewKeyDown
            Try
                If Input.Keyboard.Modifiers = ModifierKeys.None AndAlso e.Key = Input.Key.Escape Then
                    e.Handled = True
                    CancelPressed()
                End If

            Catch ex As Exception
                Settings.ErrorHandler(ex)

            End Try

        End Sub

        Private Sub CancelPressed()
            ' Closing the dialog this way is refused by CheckIntegrityWindow_Closing while a check
            ' is running.
            DialogResult = False
        End Sub

        Private Sub ProgressInner(row As ProgressRow)
            ' A row with a non-empty tag equal to the last row's tag replaces that row and keeps
            ' its original time. For example, two messages tagged "A" produce one line with the
            ' first time and the second message. Every Progress call in this class passes no tag,
            ' so each one appends.
            If ProgressRows.Count > 0 AndAlso Not (row.Tag = "") AndAlso ProgressRows.Item(ProgressRows.Count - 1).Tag = row.Tag Then
                row.Date = ProgressRows.Item(ProgressRows.Count - 1).Date
                ProgressRows.Item(ProgressRows.Count - 1) = row

            Else
                ProgressRows.Add(row)
                ' Focuses the newly added row so the grid scrolls to the latest message.
                Dim RowHandle As Integer = ProgressGrid.GetRowHandleByVisibleIndex(ProgressRows.Count - 1)
                ProgressView.MoveFocusedRow(ProgressGrid.GetRowVisibleIndexByHandle(RowHandle))

            End If

        End Sub

        Private Sub Progress(msg As String, Optional tag As String = "")
            Dim x As New ProgressRow With {.Date = Now, .Message = msg, .Tag = tag}
            ' Safe to call from the worker. Invoke blocks until the UI thread has added the row.
            Dispatcher.Invoke(New Action(Of ProgressRow)(AddressOf ProgressInner), Windows.Threading.DispatcherPriority.Render, x)
        End Sub


        Private Sub StartButton_Click(sender As Object, e As Windows.RoutedEventArgs) Handles StartButton.Click
            Try
                ' A first press starts the run. A press after the run opens the report, since the
                ' completed handler sets InnerState to FinishedOk.
                If InnerState = SubsystemRowState.None Then
                    StartButton.IsEnabled = False
                    ' Locks the Selected column so the worker never sees selections change while
                    ' it loops.
                    Selected.AllowEditing = DevExpress.Utils.DefaultBoolean.False

                    CancelButton.IsEnabled = False

                    ' Created here, before the worker runs, because RefreshCurrentSubSystem adds
                    ' errors to it.
                    report = New CheckIntegrityReport

                    InnerState = SubsystemRowState.Checking
                    worker.RunWorkerAsync()


                ElseIf InnerState = SubsystemRowState.FinishedOk Then
                    ' Closes the dialog with a positive result, then shows the collected report.
                    DialogResult = True
                    report.HelpId = HelpId
                    report.Show(False, True)

                End If

            Catch ex As Exception
                Settings.ErrorHandler(ex)

            End Try
        End Sub

        Private Sub worker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles worker.DoWork
            ' The worker thread takes the application's culture, so resource strings in progress
            ' messages match the UI language.
            SettingsHelper.SetCurrentThreadCulture(Settings.GetCurrentCultureName(False))

            Progress(BusinessObjects.Resources.Resources.IntegrityCheckBegin)

            ' SQL_DBCC runs once, before the first selected subsystem. If it throws, FirstTime
            ' stays True, so it is tried again for the next selected subsystem.
            Dim FirstTime As Boolean = True
            Processor = New CheckIntegrityProcessor(Main.BOS)

            ' Uses the SubSystemIndex field as the loop variable so the UI handlers can see the
            ' current row.
            For SubSystemIndex = 0 To SubSystemRows.Count - 1
                Dim CurrentSubSystem As SubSystemRow = SubSystemRows(SubSystemIndex)

                If CurrentSubSystem.Selected Then
                    ' State is changed on the worker thread. RefreshIcon then makes the grid
                    ' re-read it through the unbound column.
                    CurrentSubSystem.State = SubsystemRowState.Checking
                    Dispatcher.Invoke(AddressOf RefreshIcon, Windows.Threading.DispatcherPriority.Normal)

                    Try
                        If FirstTime Then
                            Processor.SQL_DBCC()
                            FirstTime = False
                        End If

                        ' A subsystem value with no Case runs no check and ends FinishedOk unless
                        ' errors were counted.
                        Select Case CurrentSubSystem.SubSystem
                            Case SubSystems.GeneralLedger
                                Processor.RunGeneralLedgerCheckIntegrity()
                            Case SubSystems.Materials
                                Processor.RunMaterialsCheckIntegrity()
                            Case SubSystems.ShortLifeItems
                                Processor.RunQWCheckIntegrity()
                            Case SubSystems.Salary
                                Processor.RunSalaryCheckIntegrity()
                            Case SubSystems.FixedAssets
                                Processor.RunFixedAssetsCheckIntegrity()
                        End Select

                        ' ErrorsCount is raised by RefreshCurrentSubSystem for each IntegrityError
                        ' event during the check. For example, two errors give FinishedError, and
                        ' none give FinishedOk.
                        CurrentSubSystem.State = If(CurrentSubSystem.ErrorsCount = 0, SubsystemRowState.FinishedOk, SubsystemRowState.FinishedError)
                        Dispatcher.Invoke(AddressOf RefreshIcon, Windows.Threading.DispatcherPriority.Normal)
                    Catch ex As Exception
                        ' An exception marks only this subsystem Canceled and the loop moves on to
                        ' the next one. The exception message becomes the report header and the
                        ' stack trace becomes the entry.
                        CurrentSubSystem.State = SubsystemRowState.Canceled
                        Dispatcher.Invoke(AddressOf RefreshIcon, Windows.Threading.DispatcherPriority.Normal)
                        Dispatcher.Invoke(New Action(Of String, String)(AddressOf RefreshCurrentSubSystem), Windows.Threading.DispatcherPriority.Normal, ex.Message, ex.StackTrace)
                    End Try
                End If

            Next

            Progress(BusinessObjects.Resources.Resources.IntegrityCheckEnd)

        End Sub

        ''' <summary>
        ''' Progress marshals to the UI thread itself, so this handler needs no Dispatcher call.
        ''' </summary>
        Private Sub Processor_IntegrityCheckStart(ByVal Header As String) Handles Processor.IntegrityCheckStart
            Progress(Header)
        End Sub

        Private Sub Processor_IntegrityError(ByVal Header As String, ByVal msg As String) Handles Processor.IntegrityError
            Dispatcher.Invoke(New Action(Of String, String)(AddressOf RefreshCurrentSubSystem), Windows.Threading.DispatcherPriority.Normal, Header, msg)
        End Sub

        ''' <summary>
        ''' Runs on the UI thread. It charges the error to the row at SubSystemIndex, refreshes that
        ''' row and appends the error to the report.
        ''' </summary>
        Private Sub RefreshCurrentSubSystem(ByVal Header As String, ByVal msg As String)
            Dim CurrentSubSystem As SubSystemRow = SubSystemRows(SubSystemIndex)
            CurrentSubSystem.ErrorsCount += 1
            Dim RowHandle As Integer = SubSystemsGrid.GetRowHandleByListIndex(SubSystemIndex)
            SubSystemsGrid.RefreshRow(RowHandle)

            report.AddError(Header, msg)

        End Sub

        Private Sub RefreshIcon()
            Dim RowHandle As Integer = SubSystemsGrid.GetRowHandleByListIndex(SubSystemIndex)
            SubSystemsGrid.RefreshRow(RowHandle)
        End Sub

        ''' <summary>
        ''' The start button turns into a details button but is enabled only when the report has
        ''' rows. After a clean run, only Cancel remains active.
        ''' </summary>
        Private Sub worker_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles worker.RunWorkerCompleted
            StartButton.Content = Core.Resources.Details
            InnerState = SubsystemRowState.FinishedOk
            CancelButton.IsEnabled = True
            If report IsNot Nothing AndAlso report.RowsCount > 0 Then
                StartButton.IsEnabled = True
            End If
        End Sub

        ''' <summary>
        ''' Keeps the window open during a run, whether the close comes from Cancel, Escape or the
        ''' title bar.
        ''' </summary>
        Private Sub CheckIntegrityWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
            If InnerState = SubsystemRowState.Checking Then
                e.Cancel = True
            End If
        End Sub

        ''' <summary>
        ''' F1 opens help for the page named by HelpId.
        ''' </summary>
        Private Sub CheckIntegrityWindow_PreviewKeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.PreviewKeyDown
            Try
                If Input.Keyboard.Modifiers = ModifierKeys.None AndAlso e.Key = Input.Key.F1 Then
                    e.Handled = True
                    HelpProvider.Show(HelpId)
                End If

            Catch ex As Exception
                Settings.ErrorHandler(ex)

            End Try

        End Sub

#End Region

    End Class

    ''' <summary>
    ''' A report built one error at a time, with errors grouped under their header and numbered
    ''' within each group.
    ''' </summary>
    Public Class CheckIntegrityReport
        Inherits AsReport

#Region "Fields"

        Private LastHeader As String = "Unknown"
        ''' <summary>
        ''' Entries under the current header. It is reset to zero when a new header arrives.
        ''' </summary>
        Private iCount As Integer = 0
        Private RepCaption As String

#End Region

#Region "Properties"

        Public Overrides ReadOnly Property Name As String
            Get
                Return "DBCheckIntegrity"
            End Get
        End Property

#End Region

#Region "Subs & Functions"

        Public Sub New(Optional ByVal Caption As String = "")
            MyBase.New()
            AllowRefresh = False

            RepCaption = Caption
        End Sub

        ''' <summary>
        ''' Falls back to the standard integrity checking title when no caption was passed or it is
        ''' blank.
        ''' </summary>
        Public Overrides Function Caption() As String

            If String.IsNullOrWhiteSpace(RepCaption) Then
                Return Core.Resources.DataIntegrityChecking
            Else
                Return RepCaption
            End If

        End Function

        Public Sub AddError(ByVal header As String, ByVal msg As String)
            Dim Rep As AsReportViewer = ReportPanel
            ' Width of the number column. It starts at 5 and widens with the count before this
            ' entry: 10000 gives 6, 100000 gives 7, 1000000 gives 8.
            Dim ixWidth As Integer = 5

            If iCount >= 10000 Then ixWidth += 1
            If iCount >= 100000 Then ixWidth += 1
            If iCount >= 1000000 Then ixWidth += 1

            ' A new header writes a blank row, the header indented by ixWidth, and another blank
            ' row, then restarts numbering at 1.
            If LastHeader <> header Then
                Rep.AddString("", AsRepRowStyle.StringRow, Nothing, 0D)
                Rep.AddString(Space(ixWidth) & header, AsRepRowStyle.CaptionRow, Nothing, 0D)
                Rep.AddString("", AsRepRowStyle.StringRow, Nothing, 0D)

                LastHeader = header
                iCount = 0
            End If

            iCount += 1
            ' For a message on several lines, only the first line carries the number. Later lines
            ' are indented by ixWidth so they line up with the text. Lines are split only on
            ' vbNewLine (CR LF).
            If InStr(msg, vbNewLine) > 0 Then
                Dim ss As String() = Split(msg, vbNewLine)
                Dim FirstStep As Boolean = True

                For Each s As String In ss

                    If FirstStep Then
                        Rep.AddString((CStr(iCount) & ". ").LeftAlign(ixWidth) & s, AsRepRowStyle.StringRow, Nothing, 0D)
                        FirstStep = False

                    Else
                        Rep.AddString(Space(ixWidth) & s, AsRepRowStyle.StringRow, Nothing, 0D)

                    End If

                Next

            Else
                Rep.AddString((CStr(iCount) & ". ").LeftAlign(ixWidth) & msg, AsRepRowStyle.StringRow, Nothing, 0D)

            End If

        End Sub

#End Region

    End Class

End Namespace
