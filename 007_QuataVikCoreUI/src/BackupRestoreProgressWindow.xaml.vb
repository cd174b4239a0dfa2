' Shows a dialog that runs a database backup or restore on a background thread and reports its two
' stages on two progress bars. The constructor builds the processor and keeps the arguments, and
' the Loaded handler labels the window for the chosen mode and starts the worker. The processor's
' progress events arrive as text messages, are parsed into a percent and a stage flag, and are
' marshalled to the UI thread. There they fill the bar for that stage. Once the worker finishes,
' the title shows the result and the close button is enabled.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Threading
Imports DevExpress.Xpf.Core
Partial Public Class BackupRestoreProgressWindow
    Inherits DXWindow

    ''' <summary>
    ''' Created and started in Window_Loaded, so the work begins only after the window is shown.
    ''' </summary>
    Private WithEvents worker As BackgroundWorker
    ''' <summary>
    ''' Declared WithEvents so its BackupRestoreProgress event is routed to the handler below.
    ''' </summary>
    Private WithEvents BackupRestoreProcessor As BackupRestoreProcess
    Private DatabaseName, FileName, Comment As String
    Private BackupProcess As Boolean

    ''' <summary>
    ''' Only stores state here; BackupProcess selects backup (True) or restore (False) for the later
    ''' steps.
    ''' </summary>
    Public Sub New(BOS As BusinessObjectsServerBase, ServerName As String, DatabaseName As String, BackuPath As String, FileName As String, Optional BackupProcess As Boolean = False, Optional Comment As String = "")
        InitializeComponent()
        Owner = Settings.HostingEnvironment()
        BackupRestoreProcessor = New BackupRestoreProcess(BOS, ServerName, DatabaseName, BackuPath)
        Me.DatabaseName = DatabaseName
        Me.FileName = FileName
        Me.BackupProcess = BackupProcess
        Me.Comment = Comment
        Settings.SetFonts(Me)
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        LDBName.Label = Core.Resources.Database
        TEDBName.Text = DatabaseName
        ' In backup mode the first bar is the database backup and the second the archive; in
        ' restore mode the archive is extracted first and the database restored second.
        If BackupProcess Then
            Title = Core.Resources.BackupInfo
            LProgressBar1.Label = Core.Resources.CreatingBackup
            LProgressBar2.Label = Core.Resources.CreatingArchive
        Else
            Title = Core.Resources.RestoreInfo
            LProgressBar1.Label = Core.Resources.ExtractingArchive
            LProgressBar2.Label = Core.Resources.Restoring
        End If
        CloseButton.Content = "Ok"
        CloseButton.IsEnabled = False
        ' Both bars share a 0–100 range, so percents parsed from the processor's messages can be
        ' assigned as they are.
        With ProgressBar1
            .Minimum = 0.0
            .Maximum = 100.0
            .Value = 0.0
            .ContentDisplayMode = DevExpress.Xpf.Editors.ContentDisplayMode.Value
            .IsPercent = True
            .DisplayFormatString = "p0"
        End With
        With ProgressBar2
            .Minimum = 0.0
            .Maximum = 100.0
            .Value = 0.0
            .ContentDisplayMode = DevExpress.Xpf.Editors.ContentDisplayMode.Value
            .IsPercent = True
            .DisplayFormatString = "p0"
        End With
        worker = New BackgroundWorker()
        worker.RunWorkerAsync()
    End Sub

    Private Sub worker_DoWork(sender As Object, e As DoWorkEventArgs) Handles worker.DoWork
        ' The worker thread does not inherit the UI culture, so it is set from settings before the
        ' processor runs.
        SettingsHelper.SetCurrentThreadCulture(Settings.GetCurrentCultureName(False))
        If BackupProcess Then
            BackupRestoreProcessor.BackupProcess(FileName, Comment, Date.Now)
        Else
            BackupRestoreProcessor.RestoreProcess(FileName)
        End If
    End Sub

    Private Sub worker_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles worker.RunWorkerCompleted
        If BackupProcess Then
            ' Success is judged only by the second bar reaching exactly 100, which is the final
            ' stage in either mode.
            If ProgressBar2.Value = 100 Then
                Title = Core.Resources.BackupSuccessful
            Else
                ' A failed backup keeps its title and appends the error word, while a failed
                ' restore replaces the title.
                Title += " - " + Core.Resources.ErrorWord
            End If
        Else
            If ProgressBar2.Value = 100 Then
                Title = Core.Resources.RestoreSuccessful
            Else
                Title = Core.Resources.RestoreError
            End If
        End If
        CloseButton.IsEnabled = True
    End Sub

    Private Sub BackupRestoreProcessor_BackupRestoreProgress(progress As BackupRestoreProgeressEventArgs) Handles BackupRestoreProcessor.BackupRestoreProgress
        ' A message such as "45 percent" means database progress: the first space-separated token
        ' "45" becomes Percent and Zip is False.
        If progress.Message.Contains("percent") Then
            progress.Zip = False
            progress.Percent = CShort(Split(progress.Message, " ").GetValue(0))
            ' Dispatcher.Invoke runs ChangeProgress on the UI thread and blocks this handler until
            ' it finishes.
            Dispatcher.Invoke(New Action(Of BackupRestoreProgeressEventArgs)(AddressOf ChangeProgress), DispatcherPriority.Render, progress)
        Else
            ' A purely numeric message such as "73" is archive progress, so Zip is True.
            If IsNumeric(progress.Message) Then
                progress.Zip = True
                progress.Percent = CShort(progress.Message)
                Dispatcher.Invoke(New Action(Of BackupRestoreProgeressEventArgs)(AddressOf ChangeProgress), DispatcherPriority.Render, progress)
            Else
                ' Messages that are neither progress nor carry an exception are dropped.
                If Not progress.Exception Is Nothing Then
                    Dispatcher.Invoke(New Action(Of BackupRestoreProgeressEventArgs)(AddressOf ChangeProgress), DispatcherPriority.Render, progress)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Maps the stage flag to a bar: in backup, archive progress goes to bar 2 and database
    ''' progress to bar 1, and in restore the mapping is reversed.
    ''' </summary>
    Private Sub ChangeProgress(ByVal progress As BackupRestoreProgeressEventArgs)
        If Not progress.Exception Is Nothing Then
            Settings.HostingEnvironment().ErrorHandler(progress.Exception)
        Else
            If progress.Zip Then
                If BackupProcess Then
                    ProgressBar2.Value = progress.Percent
                Else
                    ProgressBar1.Value = progress.Percent
                End If
            Else
                If BackupProcess Then
                    ProgressBar1.Value = progress.Percent
                Else
                    ProgressBar2.Value = progress.Percent
                End If
            End If
        End If
    End Sub

    Private Sub CloseButton_Click(sender As Object, e As RoutedEventArgs) Handles CloseButton.Click
        Close()
    End Sub

    Private Sub Window_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' Closing is refused while the operation is still running.
        If worker.IsBusy Then
            e.Cancel = True
        End If
    End Sub
End Class
