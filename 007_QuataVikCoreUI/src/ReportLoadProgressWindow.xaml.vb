' A WPF window that shows progress while an AsReport loads. The constructor sets up a marquee bar,
' an elapsed-time timer and a BackgroundWorker. When the window is loaded, the worker sets the
' thread culture and then runs rep.BeforeLoadWrapper synchronously on the hosting dispatcher,
' saving any exception in ex. When the worker completes, the window stops the timer, shows either
' the error or the updated report on rep.ReportPanel, and closes. The cancel button and
' rep.StatusChanged only change the shown text and rep.IsCanceled.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Effects
Imports System.Windows.Threading
Imports DevExpress.Xpf.Editors

Partial Public Class ReportLoadProgressWindow
    Inherits Window
    Public Property Status As String

    Private timer As DispatcherTimer
    Private StartTime As DateTime
    Public WithEvents rep As AsReport
    Private WithEvents Worker As BackgroundWorker
    ''' <summary>
    ''' Written on the worker thread in DoWork and read in the completion handler, where it is
    ''' passed to ReportPanel.Show.
    ''' </summary>
    Dim ex As Exception = Nothing

    Public Sub New(ByVal rep As AsReport)
        ' Этот вызов является обязательным для конструктора.
        InitializeComponent()
        ButtonCancelProgress.Content = Core.Resources.StopWord
        ProgressBarExec.StyleSettings = New ProgressBarMarqueeStyleSettings()
        StartTime = DateTime.Now
        TimeBlock.Text = "00:00"
        ProgressBlock.Text = Core.Resources.ExecutingQuery
        ' This constructor overload starts the timer at once. It ticks every 50 ms on the text
        ' block's dispatcher until the completion handler stops it.
        timer = New DispatcherTimer(New TimeSpan(0, 0, 0, 0, 50), DispatcherPriority.Normal, AddressOf TimerEventHandler, ProgressBlock.Dispatcher)
        Me.rep = rep
        Worker = New BackgroundWorker
        Worker.WorkerReportsProgress = True
        Worker.WorkerSupportsCancellation = True
        AddHandler Worker.DoWork, AddressOf worker_DoWork
        Me.FontFamily = New FontFamily(Settings.GetFontFamily(False))
        Me.FontSize = Settings.GetFontSize(False)

    End Sub
    Private Delegate Sub FillReport()
    Private Sub TimerEventHandler(sender As Object, e As EventArgs)
        Dim elapsedTime As TimeSpan = DateTime.Now - StartTime
        ' The format holds only minutes and seconds, so past one hour the display wraps. For
        ' example, 1:02:05 elapsed shows as "02:05".
        TimeBlock.Text = elapsedTime.ToString("mm\:ss")
    End Sub
    Private Sub ButtonCancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonCancelProgress.Click
        ' The button is disabled on the first click, so further clicks do nothing. The status text
        ' is posted at Send priority, and the report is told to stop through rep.IsCanceled.
        If ButtonCancelProgress.IsEnabled Then
            ButtonCancelProgress.IsEnabled = False
            ButtonCancelProgress.Content = Core.Resources.Aborting
            ProgressBlock.Dispatcher.BeginInvoke(New UpdateStatusDelegate(AddressOf UpdateStatus), DispatcherPriority.Send, Core.Resources.Aborting)
            rep.IsCanceled = True
        End If
    End Sub
    Private Sub DataViewLoadProgressWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        Worker.RunWorkerAsync()
    End Sub
    ''' <summary>
    ''' Set after the first successful fill, so any later run of DoWork skips calling
    ''' BeforeLoadWrapper again.
    ''' </summary>
    Property prizDoWork As Boolean
    Private Sub worker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles Worker.DoWork
        Try

            SettingsHelper.SetCurrentThreadCulture(Settings.GetCurrentCultureName(False))
            If prizDoWork Then
            Else
                ' Invoke blocks the worker thread until BeforeLoadWrapper has finished on the
                ' hosting dispatcher at Render priority. Any exception it throws comes back here
                ' and is caught below.
                Settings.HostingEnvironment.Dispatcher.Invoke(New FillReport(AddressOf rep.BeforeLoadWrapper), System.Windows.Threading.DispatcherPriority.Render)
                prizDoWork = True
            End If
            ' Cancel is set on both the success path and the failure path, so the completion
            ' handler sees the same result either way; an error is carried only in ex.
            e.Cancel = True
        Catch exept As Exception
            ex = exept
            e.Cancel = True
        End Try


    End Sub

    Private Sub worker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles Worker.RunWorkerCompleted
        timer.Stop()
        ' The window closes only when no cancellation was requested through the worker itself;
        ' rep.IsCanceled has no effect on this check.
        If Not Worker.CancellationPending Then
            ' When this is not an update, Show is called even when ex is Nothing. For an update,
            ' ex decides between showing the error and calling ShowUpdated. In both cases
            ' IsCanceled is reset first.
            If rep.IsUpdate = False Then
                Settings.HostingEnvironment.Dispatcher.Invoke(Sub()
                                                                  rep.IsCanceled = False
                                                                  rep.ReportPanel.Show(ex, False)
                                                              End Sub)


            Else
                Settings.HostingEnvironment.Dispatcher.Invoke(Sub()
                                                                  rep.IsCanceled = False
                                                                  If ex IsNot Nothing Then
                                                                      rep.ReportPanel.Show(ex, False)
                                                                  Else
                                                                      rep.ReportPanel.ShowUpdated()
                                                                  End If
                                                              End Sub)
            End If
            Me.Close()
        End If
    End Sub
    Public Delegate Sub UpdateStatusDelegate(ByVal status As String)
    Sub UpdateStatus(ByVal status As String)
        ProgressBlock.Text = status
    End Sub
    Sub UpdateButtonText(ByVal status As String)
        ButtonCancelProgress.Content = status
    End Sub

    Private Sub rep_StatusChanged(sender As Object, msg As String) Handles rep.StatusChanged
        ' The event may be raised off the UI thread, so the text change is posted to the text
        ' block's dispatcher instead of being set directly.
        ProgressBlock.Dispatcher.BeginInvoke(New UpdateStatusDelegate(AddressOf UpdateStatus), DispatcherPriority.Send, msg)
    End Sub
End Class
