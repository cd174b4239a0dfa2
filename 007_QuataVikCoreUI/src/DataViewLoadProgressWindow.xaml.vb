' Runs a data view's provider on a background worker while this window shows elapsed time and row
' progress, then fills the owning grid or tree panel with the result. The Loaded handler starts
' the worker. DoWork calls ExecuteDataProvider with RowProcessedInner as its per-row callback,
' then marshals DrawRows onto the hosting dispatcher. A 50 ms dispatcher timer displays the
' counters that the callback writes. The state field is shared by the cancel button and the worker
' thread under SyncLock Me, and it decides how a cancel is carried out.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Threading
Imports DevExpress.Xpf.Grid
Imports System.Windows.Media
Imports DevExpress.Xpf.Editors

Public Class DataViewLoadProgressWindow
    Private timer As DispatcherTimer
    Private StartTime As Date


    Private idv As IDataView
    ''' <summary>
    ''' Holds either a DataViewPanel or a TreeViewPanel; each Panel_ helper checks its runtime type
    ''' and does nothing for any other type.
    ''' </summary>
    Private dvp As Object
    Private WithEvents worker As BackgroundWorker

    Private Enum loadingState
        SQLStarted
        RowProcessing
        Finished
        Aborting
    End Enum
    ''' <summary>
    ''' Moves from SQLStarted to RowProcessing on the first row callback, or to Aborting when the
    ''' user cancels.
    ''' </summary>
    Private state As loadingState
    Private rowProcessed As Integer
    Private rowTotal As Integer
    Private rowProcessingPhase As String
    Private result As Object
    Private FitColumnsCalled As Boolean
    ''' <summary>
    ''' Set on the worker thread and read in RunWorkerCompleted, which runs only after DoWork has
    ''' returned.
    ''' </summary>
    Private ex As Exception = Nothing
    ''' <summary>
    ''' True only when the provider was cancelled, so the owning panel is closed together with this
    ''' window.
    ''' </summary>
    Private ClosePanel As Boolean = False

    Public Sub New(idv As IDataView, dvp As Object)
        InitializeComponent()
        ButtonCancel.Content = QuataVik.Core.Resources.StopWord
        ProgressBarExec.StyleSettings = New ProgressBarMarqueeStyleSettings()
        StartTime = Date.Now
        rowProcessed = 0
        TimeBlock.Text = "00:00"

        result = Nothing
        ProgressBlock.Text = QuataVik.Core.Resources.ExecutingQuery

        state = loadingState.SQLStarted
        ' This constructor starts the timer at once, so the clock runs from construction and not
        ' from Loaded.
        timer = New DispatcherTimer(New System.TimeSpan(0, 0, 0, 0, 50), DispatcherPriority.Normal, AddressOf TimerEventHandler, Dispatcher)
        Me.idv = idv
        Me.dvp = dvp

        FitColumnsCalled = False

        worker = New BackgroundWorker()
        Me.FontFamily = New FontFamily(Settings.GetFontFamily(False))
        Me.FontSize = Settings.GetFontSize(False)
    End Sub

    Private Sub TimerEventHandler(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim ts As TimeSpan = Date.Now - StartTime
        TimeBlock.Text = ts.ToString("mm\:ss")

        ' For example, Count 120, TotalCount 500 and phase "Reading" show "Reading 120/500"; a
        ' TotalCount of 0 shows "Reading 120".
        If rowProcessed > 0 OrElse state = loadingState.RowProcessing Then
            If rowTotal > 0 Then
                ProgressBlock.Text = rowProcessingPhase & " " & rowProcessed & "/" & rowTotal
            Else
                ProgressBlock.Text = rowProcessingPhase & " " & rowProcessed
            End If

        End If
    End Sub

    Private Sub ButtonCancel_Click(sender As Object, e As RoutedEventArgs) Handles ButtonCancel.Click
        If ButtonCancel.IsEnabled AndAlso state <> loadingState.Finished Then
            ButtonCancel.IsEnabled = False
            ButtonCancel.Content = QuataVik.Core.Resources.Aborting

            Dim CurrentState As loadingState
            ' Reading and replacing state under the lock keeps it from racing with the transition
            ' in RowProcessedInner.
            SyncLock Me
                CurrentState = state
                state = loadingState.Aborting
            End SyncLock

            ' The query can be stopped directly only while it is still executing; once rows are
            ' flowing, cancellation goes through the callback.
            If CurrentState = loadingState.SQLStarted Then
                idv.CancelSQLExecution()
            End If
            ' Else - RowProcessedInner sets Cancel on the next processed row, 
            ' then thread terminates with CancelDataPoviderException exception
        End If
    End Sub

    Private Sub DataViewLoadProgressWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        state = loadingState.SQLStarted
        worker.RunWorkerAsync()
    End Sub

    Private Sub worker_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs) Handles worker.DoWork
        Try
            SettingsHelper.SetCurrentThreadCulture(Settings.GetCurrentCultureName(False))

            ' Blocks the worker thread until the provider returns; RowProcessedInner is called on
            ' this same thread.
            result = idv.ExecuteDataProvider(AddressOf RowProcessedInner)
            ' Invoke is synchronous, so the rows are drawn before DoWork returns and therefore
            ' before RunWorkerCompleted runs.
            Settings.HostingEnvironment.Dispatcher.Invoke(New Action(Of Object)(AddressOf DrawRows), DispatcherPriority.Render, New Object() {result})
        Catch ex2 As CancelDataPoviderException
            ex = ex2
            ClosePanel = True
        Catch ex2 As Exception
            Dim bos As String = If(Not IsNothing(Settings.HostingEnvironment.BOS), Settings.HostingEnvironment.BOS.DatabaseName, "")
            Settings.GibraltarLogWarning($"ExecuteDP_worker_DoWork DataView Name: {idv.Name} (Database - {bos})", $"Exception - {ex2.Message}", "System.Info")
            ex = ex2
        End Try
    End Sub

    ' This method is invoked when the BackgroundWorker is complete.  
    Private Sub worker_RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs) Handles worker.RunWorkerCompleted
        timer.Stop()
        Panel_ShowOnStatusBar()

        If Not (ex Is Nothing) Then
            ' A SqlException with exactly two errors, the second reading "Operation cancelled by
            ' user.", is treated as a user cancel and is not shown.
            If TypeOf (ex) Is SqlClient.SqlException Then
                Dim ex2 As SqlClient.SqlException = ex
                If ex2.Errors.Count <> 2 OrElse
                        ex2.Errors(1).Message <> "Operation cancelled by user." Then
                    ' do not display exception message if user canceled operation
                    Settings.HostingEnvironment.ErrorHandler(ex)
                End If
            Else
                Settings.HostingEnvironment.ErrorHandler(ex)
            End If
        End If
        If ClosePanel Then Panel_ClosePanel()
        ' The window closes whether the load succeeded, failed or was cancelled.
        Me.Close()
    End Sub

    Public Sub RowProcessedInner(args As RowProcessedCallbackArgs)
        ' These counters are written without the lock; the timer only reads them for display.
        rowProcessed = args.Count
        rowTotal = args.TotalCount
        rowProcessingPhase = args.ProcessingPhase

        SyncLock Me
            If state = loadingState.SQLStarted Then
                state = loadingState.RowProcessing
            ElseIf state = loadingState.Aborting Then
                args.Cancel = True
            End If
        End SyncLock
    End Sub

    Private Sub DrawRows(ByVal rows As Object)
        ' Because EndDataUpdate sits in Finally, the begin/end update pair stays balanced even if
        ' FillData throws.
        Panel_BeginDataUpdate()
        Try
            idv.FillData(rows)
            Panel_ClearSelection()
        Finally
            Panel_EndDataUpdate()
        End Try

        ' The flag limits column fitting to the first draw in this window.
        If Not FitColumnsCalled Then
            Panel_FitColumns()
            FitColumnsCalled = True
        End If
    End Sub

    Private Sub Panel_ShowOnStatusBar()
        If TypeOf (dvp) Is DataViewPanel Then
            CType(dvp, DataViewPanel).ShowOnStatusBar()
        ElseIf TypeOf (dvp) Is TreeViewPanel Then
            CType(dvp, TreeViewPanel).ShowOnStatusBar()
        End If
    End Sub

    Private Sub Panel_BeginDataUpdate()
        If TypeOf (dvp) Is DataViewPanel Then
            CType(dvp, DataViewPanel).Grid.BeginDataUpdate()
        ElseIf TypeOf (dvp) Is TreeViewPanel Then
            CType(dvp, TreeViewPanel).Tree.BeginDataUpdate()
        End If
    End Sub

    Private Sub Panel_EndDataUpdate()
        If TypeOf (dvp) Is DataViewPanel Then
            CType(dvp, DataViewPanel).Grid.EndDataUpdate()
        ElseIf TypeOf (dvp) Is TreeViewPanel Then
            CType(dvp, TreeViewPanel).Tree.EndDataUpdate()
        End If
    End Sub

    Private Sub Panel_FitColumns()
        If TypeOf (dvp) Is DataViewPanel Then
            CType(dvp, DataViewPanel).FitColumns()
        ElseIf TypeOf (dvp) Is TreeViewPanel Then
            CType(dvp, TreeViewPanel).FitColumns()
        End If
    End Sub

    Private Sub Panel_ClearSelection()
        If TypeOf (dvp) Is DataViewPanel Then
            CType(dvp, DataViewPanel).ClearSelection()
        ElseIf TypeOf (dvp) Is TreeViewPanel Then
            CType(dvp, TreeViewPanel).ClearSelection()
        End If
    End Sub

    Private Sub Panel_ClosePanel()
        If TypeOf (dvp) Is DataViewPanel Then
            Settings.HostingEnvironment.ClosePanel(CType(dvp, DataViewPanel))
        ElseIf TypeOf (dvp) Is TreeViewPanel Then
            Settings.HostingEnvironment.ClosePanel(CType(dvp, TreeViewPanel))
        End If
    End Sub
End Class
