' Shows a marquee bar and an elapsed-time readout while a background worker creates the named
' database. Loading the window starts the worker. The worker calls AddDatabase off the UI thread
' and keeps any exception in a field instead of letting it escape. On completion the timer stops,
' the stored error is passed to the error handler, DialogResult is set accordingly and the window
' closes.
Imports System.Windows
Imports DevExpress.Xpf.Editors
Public Class CreateFirstDatabaseProgressWindow
    Dim timer As System.Windows.Threading.DispatcherTimer
    Dim StartTime As DateTime
    Private WithEvents Worker As System.ComponentModel.BackgroundWorker
    Dim ex As Exception = Nothing
    Dim DBName As String
    Dim Caption As String

    Public Sub New(owner As Window, DBName As String, Caption As String)
        InitializeComponent()
        Me.Owner = owner
        Me.DBName = DBName
        Me.Caption = Caption
        ProgressBarExec.StyleSettings = New ProgressBarMarqueeStyleSettings()
        ProgressBlock.Text = Core.Resources.TheDatabaseIsCreating
        StartTime = DateTime.Now
        ' This constructor starts the 50 ms timer at once, and its ticks run on the UI dispatcher,
        ' so TimeBlock can be written directly.
        timer = New System.Windows.Threading.DispatcherTimer(New TimeSpan(0, 0, 0, 0, 50), System.Windows.Threading.DispatcherPriority.Normal, AddressOf TimerEventHandler, ProgressBlock.Dispatcher)
        Worker = New System.ComponentModel.BackgroundWorker()
        Worker.WorkerReportsProgress = True
        Worker.WorkerSupportsCancellation = True
    End Sub

    Private Sub TimerEventHandler(sender As Object, e As EventArgs)
        Dim dT As TimeSpan = DateTime.Now - StartTime
        ' For example, 75 seconds shows "01:15". Hours are not shown, so the display wraps after
        ' an hour.
        TimeBlock.Text = dT.ToString("mm\:ss")
    End Sub

    Private Sub DataViewLoadProgressWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Worker.RunWorkerAsync()
    End Sub

    Private Sub worker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles Worker.DoWork
        Try
            ' Applies the configured culture to the worker thread before any work is done there.
            SettingsHelper.SetCurrentThreadCulture(Settings.GetCurrentCultureName(False))
            Settings.HostingEnvironment().BOS().DBManager().AddDatabase(DBName, Caption)
        Catch ex As Exception
            ' Read later in RunWorkerCompleted, which is raised on the UI thread and decides the
            ' dialog result.
            Me.ex = ex
        End Try
    End Sub

    Private Sub worker_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles Worker.RunWorkerCompleted
        timer.Stop()
        If ex IsNot Nothing Then
            Settings.HostingEnvironment.ErrorHandler(ex)
            DialogResult = False
        Else
            DialogResult = True
        End If
        Close()
    End Sub
End Class
