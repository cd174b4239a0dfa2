' Shows a progress window while the database upgrade runs on a background thread, keeping the UI
' responsive. The constructor prepares a marquee progress bar, an elapsed-time timer and the
' worker. The window's Loaded event starts the worker, which calls TryUpgrade and stores any
' exception in a shared field rather than throwing it. The completion handler runs after that and
' uses the field to set the dialog result before closing. It then reports compilation errors and
' upgrade warnings.
Imports System.Windows
Imports System.Windows.Threading
Imports QuataVik
Imports QuataVik.Core.DBManagement
Imports DevExpress.Spreadsheet
Public Class UpgradeProgressWindow

    Dim timer As DispatcherTimer
    Dim StartTime As DateTime

    Private WithEvents Worker As System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' Written on the worker thread and read only in the completion handler, so a failed upgrade is
    ''' reported on the UI thread.
    ''' </summary>
    Dim ex As Exception = Nothing
    Private dbManager As DBManagerBase


    Public Sub New(owner As Window)

        ' This call is required by the designer.
        InitializeComponent()

        Me.Owner = owner
        ProgressBarExec.StyleSettings = New DevExpress.Xpf.Editors.ProgressBarMarqueeStyleSettings

        ProgressBlock.Text = Core.Resources.TheDatabaseIsUpdating
        If SettingsHelper.Localization = Localizations.Georgia Then
            ' Widens the bar for fonts larger than 11; at font size 13 this adds 50 here or 70 in
            ' the other branch, and smaller fonts shrink it.
            ProgressBarExec.Width = ProgressBarExec.Width + (Settings.GetFontSize - 11) * 25
        Else
            ProgressBarExec.Width = ProgressBarExec.Width + (Settings.GetFontSize - 11) * 35
        End If

        StartTime = DateTime.Now

        ' Ticks every 50 ms on the text block's dispatcher and shows the time since StartTime as
        ' minutes and seconds.
        timer = New DispatcherTimer(New TimeSpan(0, 0, 0, 0, 50), DispatcherPriority.Normal, New EventHandler(AddressOf TimerEventHandler), ProgressBlock.Dispatcher)

        Me.Worker = New ComponentModel.BackgroundWorker
        Me.Worker.WorkerReportsProgress = True
        Me.Worker.WorkerSupportsCancellation = True

        dbManager = HostingEnvironment.BOS().DBManager

    End Sub
    Private Sub TimerEventHandler(ByVal sender As Object, ByVal e As EventArgs)
        Dim ts As TimeSpan = (DateTime.Now - StartTime)
        TimeBlock.Text = ts.ToString("mm\:ss")
    End Sub

    Private Sub DataViewLoadProgressWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Me.Worker.RunWorkerAsync()
    End Sub

    Private Sub worker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles Worker.DoWork
        Try
            ' The worker thread gets the configured culture, so culture-dependent text produced
            ' during the upgrade matches the UI.
            SettingsHelper.SetCurrentThreadCulture(Settings.GetCurrentCultureName())

            dbManager.TryUpgrade()
        Catch ex As Exception
            Me.ex = ex
        End Try

    End Sub

    Private Sub worker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles Worker.RunWorkerCompleted
        timer.Stop()

        If Not ex Is Nothing Then
            HostingEnvironment.ErrorHandler(ex)
            DialogResult = False
        Else
            DialogResult = True
        End If
        Me.Close()

        ' Runs after Close, so this message and the warnings viewer appear once the progress
        ' window is gone.
        If dbManager.ErrorOccuredDuringExtensionsCompilation Then MessageBox.Show("An error occurred during compilation of the extensions", "")

        ShowVersionChangeWarnings()
    End Sub

    Private Sub ShowVersionChangeWarnings()
        ' A nonzero warning count converts to True, so the viewer opens only when there is at
        ' least one warning.
        If Not dbManager.Warnings Is Nothing AndAlso dbManager.Warnings.Count Then

            Dim errorViewer = New EnumerateErrorsReportViewer(Core.Resources.Warnings, "UpgradeWarnings")

            For Each warning In dbManager.Warnings
                errorViewer.AddError(warning.Message, warning.SourceGuid)
            Next

            errorViewer.Show()
        End If

    End Sub
End Class
