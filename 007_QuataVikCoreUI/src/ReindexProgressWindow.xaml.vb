' Shows a window that runs a database reindex on a background thread and reports each step. On
' load it creates the indexer, sizes the progress bar to the indexer's step count and starts the
' worker. The worker runs the indexer. Its progress events are passed to the UI thread, which
' updates the bar and message and reports errors. OK is enabled only when the worker completes,
' and the window refuses to close while the worker is busy.
Imports System.Windows
Imports DevExpress.Xpf.Editors

Public Class ReindexProgressWindow

    Private ServerName As String
    Private DatabaseName As String
    Private DeleteSpecSymbols As Boolean


    Private WithEvents indexer As DBManagement.DBIndexer
    Private WithEvents worker As System.ComponentModel.BackgroundWorker

    Public Sub New(ServerName As String, DatabaseName As String, DeleteSpecSymbols As Boolean)
        InitializeComponent()
        Me.ServerName = ServerName
        Me.DatabaseName = DatabaseName
        Me.DeleteSpecSymbols = DeleteSpecSymbols
        Me.Title = String.Format(Core.Resources.ReindexDatabase, DatabaseName)
        Owner = HostingEnvironment()
    End Sub


    Private Sub ReindexProgressWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ' Created here rather than in the constructor so that TotalSteps can set the bar's Maximum
        ' before the run starts.
        indexer = New DBManagement.DBIndexer(Settings.HostingEnvironment.BOS, ServerName, DatabaseName, DeleteSpecSymbols)
        ReindexProgress.Minimum = 0
        ReindexProgress.Maximum = indexer.TotalSteps
        ReindexProgress.SmallStep = 1
        ReindexProgress.LargeStep = 5
        ReindexProgress.Value = 0
        OKButton.IsEnabled = False
        OKButton.Content = "Ok"
        worker = New System.ComponentModel.BackgroundWorker
        worker.RunWorkerAsync()
    End Sub

    Private Sub OKButton_Click(sender As Object, e As RoutedEventArgs) Handles OKButton.Click
        Me.Close()
    End Sub

    Private Sub worker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles worker.DoWork
        ' Sets the worker thread's culture from settings, so text produced during the run follows
        ' the configured culture.
        SettingsHelper.SetCurrentThreadCulture(SettingsHelper.GetCurrentCultureName(False))
        indexer.Run()
    End Sub

    Private Sub worker_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles worker.RunWorkerCompleted

        OKButton.IsEnabled = True
    End Sub
    Private Sub ChangeProgress(ByVal progress As DBManagement.DBIndexerProgeressEventArgs)
        ReindexProgress.Value = progress.Step
        ReindexProgress.Content = progress.Message
        If Not progress.Exception Is Nothing Then
            ' Errors are reported for each step, but the run is not stopped here.
            Settings.HostingEnvironment.ErrorHandler(progress.Exception)
        End If
    End Sub

    Private Sub indexer_Progeress(sender As Object, eventArgs As DBManagement.DBIndexerProgeressEventArgs) Handles indexer.Progeress
        ' Progress is raised on the worker thread. Invoke blocks that thread until the UI has
        ' applied the step at Render priority.
        Me.Dispatcher.Invoke(New Action(Of DBManagement.DBIndexerProgeressEventArgs)(AddressOf ChangeProgress), System.Windows.Threading.DispatcherPriority.Render, eventArgs)
    End Sub

    Private Sub ReindexProgressWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Closing is cancelled until the run finishes, which keeps the indexer's event handlers
        ' alive.
        If worker.IsBusy Then e.Cancel = True
    End Sub
End Class
