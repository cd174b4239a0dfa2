' Shows a dialog that imports or exports a backup file on a background thread and shows its
' progress on one bar. The Loaded handler sets the title for the direction and starts the worker,
' which calls the provider. The provider's FileTransferProgress events are marshalled to the UI
' thread to update the bar. Completion enables the OK button, and the window cannot close before
' that.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Threading
Imports DevExpress.Xpf.Core
Imports QuataVik.Core.Directories
Partial Public Class FileTransferProgressWindow
    Inherits DXWindow
    ''' <summary>
    ''' WithEvents so the provider's FileTransferProgress event reaches provider_SaveAsProgress.
    ''' </summary>
    Private WithEvents provider As BackupsDataProvider
    Private WithEvents worker As BackgroundWorker
    Private mSourceFile As String
    Private mDestFile As String
    Private mImport As Boolean

    ''' <summary>
    ''' bImport True means ImportBackupFile is called, otherwise ExportBackupFile, both with source
    ''' then destination.
    ''' </summary>
    Public Sub New(SourceFile As String, DestFile As String, provider As BackupsDataProvider, Optional bImport As Boolean = False)
        InitializeComponent()
        Owner = Settings.HostingEnvironment()
        Me.provider = provider
        mSourceFile = SourceFile
        mDestFile = DestFile
        mImport = bImport
    End Sub

    Private Sub FileTransferProgressWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' Cancelling the close keeps the window open until the worker has finished.
        If worker.IsBusy Then
            e.Cancel = True
        End If
    End Sub

    Private Sub FileTransferWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        If mImport Then
            Title = Core.Resources.BackupImport
        Else
            Title = Core.Resources.BackupExport
        End If
        OKButton.IsEnabled = False
        OKButton.Content = "Ok"
        ' The bar runs 0–100 so the provider's percent can be assigned directly.
        With FileTransfer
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

    Private Sub OKButton_Click(sender As Object, e As RoutedEventArgs) Handles OKButton.Click
        Close()
    End Sub

    Private Sub worker_DoWork(sender As Object, e As DoWorkEventArgs) Handles worker.DoWork
        ' Gives the worker thread the same culture as the UI before the provider runs.
        SettingsHelper.SetCurrentThreadCulture(Settings.GetCurrentCultureName(False))
        If mImport Then
            provider.ImportBackupFile(mSourceFile, mDestFile)
        Else
            provider.ExportBackupFile(mSourceFile, mDestFile)
        End If
    End Sub

    Private Sub worker_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles worker.RunWorkerCompleted
        ' A failed transfer shows its error; OK is enabled however the transfer ended.
        If e.Error IsNot Nothing Then Settings.HostingEnvironment.ErrorHandler(e.Error)
        OKButton.IsEnabled = True
    End Sub

    Private Sub provider_SaveAsProgress(percent As Int16) Handles provider.FileTransferProgress
        ' Invoke runs the update synchronously on the UI thread, since the event may be raised off
        ' it.
        Dispatcher.Invoke(New Action(Of Int16)(AddressOf ChangeProgress), DispatcherPriority.Render, percent)
    End Sub

    Private Sub ChangeProgress(ByVal percent As Int16)
        FileTransfer.Value = percent
    End Sub
End Class
