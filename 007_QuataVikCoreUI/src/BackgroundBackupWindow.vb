' Runs an unattended backup of one or more SQL databases in a progress window and can then send
' each archive to Dropbox or a local folder. The constructor fixes the transfer target and queues
' Start on the dispatcher. Start loops over the database names: it creates a .bak file, zips it
' with a metadata comment, deletes the .bak when allowed, records the backup date and transfers
' the archive. Progress comes back through Report, a DispatcherTimer shows elapsed time, and the
' state field with the CancellationTokenSource links the Stop button to the window's refusal to
' close before Start ends.
Imports QuataVik.Core
Imports System.ComponentModel
Imports System.Threading
Imports DevExpress.Xpf.Grid
Imports QuataVik.Core.BackupRestore
Imports System.IO
Imports System.Data.SqlClient
Imports System.Windows.Threading
Imports DevExpress.Xpf.Core
Imports System.Windows
Imports ECRConnector
Imports System.Globalization
Imports Dropbox.Api
Imports System.Net.Http
Imports System.Security.Permissions
Imports System.Security.Principal
Imports DevExpress.Xpf.Printing
Imports Gibraltar.Agent
Imports System.ServiceModel
Imports SignLib
Imports DevExpress.XtraPrinting
Imports Independentsoft.Office.Word.Serialization
Imports System.Text
Imports DevExpress.XtraReports.UI

Public Class BackgroundBackupWindow
    Inherits DXWindow
    Implements IProgress(Of ProgressIndicationValue)

    ''' <summary>
    ''' None means no transfer step follows zipping, and the transfer arrow and target images are
    ''' hidden.
    ''' </summary>
    Public Enum TransferModes
        None = 1
        DropBox = 2
        LocalDirectory = 3
    End Enum
    Private timer As DispatcherTimer
    Private StartTime As Date
    ''' <summary>
    ''' Moves from Started to Processing when Start begins, to Aborting after Stop, and to Finished
    ''' at the end of Start. Window_Closing blocks closing in every state but Finished.
    ''' </summary>
    Private state As ProgressState
    Private cts As CancellationTokenSource
    ''' <summary>
    ''' Set only in DropBox mode, read once in the constructor and reused for every database.
    ''' </summary>
    Private AccessToken As String
    Private TransferMode As TransferModes
    Private DbNames As List(Of String)
    Private BackupPath As String
    Private LocalDirectoryPath As String
    Private ZipComment As String
    Private UserName As String

    Private Enum ProgressState
        Started
        Processing
        Finished
        Aborting
    End Enum

    ''' <summary>
    ''' Replaced for each database and disposed by the Using block at the end of that iteration.
    ''' </summary>
    Private Connection As SqlConnection
    Public Sub New(ByVal DbNames As List(Of String), ByVal TransferMode As TransferModes)
        InitializeComponent()
        Me.DbNames = DbNames
        Me.TransferMode = TransferMode
        If TransferMode = TransferModes.DropBox Then
            Using masterConnection = Settings.HostingEnvironment.BOS.ConnectionManager.CreateSQLMasterDBConnection()
                Dim TokenM As New TokensManager(masterConnection)
                AccessToken = TokenM.Token(1, "")
            End Using
        ElseIf TransferMode = TransferModes.LocalDirectory Then
            ' If the configured folder is missing, the mode drops to None so the backup still runs
            ' without a copy step.
            LocalDirectoryPath = Settings.HostingEnvironment.BOS.CoreParams.LocalBackUpPath
            If Directory.Exists(LocalDirectoryPath) Then
                DropBoxImage.Source = Settings.GetImage("folder_open_32_disabled.png", False, "")
            Else
                Me.TransferMode = TransferModes.None
                ArrowToDropBoxImage.Visibility = Visibility.Collapsed
                DropBoxImage.Visibility = Visibility.Collapsed
            End If
        Else
            ArrowToDropBoxImage.Visibility = Visibility.Collapsed
            DropBoxImage.Visibility = Visibility.Collapsed
        End If
        Me.Icon = CType(Settings.HostingEnvironment, Window).Icon
        StartTime = Date.Now
        TimeBlock.Text = "00:00"
        Cancelling.Text = Core.Resources.CancellingProcessMsg
        UserName = Settings.HostingEnvironment.BOS.UserName
        cts = New CancellationTokenSource()
        Me.state = ProgressState.Started
        ' This constructor overload starts the timer at once, ticking every 50 ms on this window's
        ' dispatcher.
        timer = New DispatcherTimer(New TimeSpan(0, 0, 0, 0, 50), DispatcherPriority.Normal, AddressOf TimerEventHandler, Me.Dispatcher)

        Me.Title = Core.Resources.AutoBackUp
        ' DbNames must hold at least one name, because index 0 is read here.
        TB_DBName.Text = DbNames(0)
        ButtonCancel.IsEnabled = True
        ButtonCancel.Content = Core.Resources.StopWord
        ProgressBar.Minimum = 0.0
        ProgressBar.Maximum = 100.0
        ProgressBar.Value = 0.0
        ProgressBar.ContentDisplayMode = DevExpress.Xpf.Editors.ContentDisplayMode.Value
        ProgressBar.IsPercent = True
        ProgressBar.DisplayFormatString = "p0"
        Settings.SetFonts(Me)
        ' BeginInvoke defers Start until after the constructor returns, rather than running it
        ' inside the constructor.
        Me.Dispatcher.BeginInvoke(New Action(AddressOf Start))
    End Sub
    ''' <summary>
    ''' The ex argument picks the success or error icons and fills Details. The Id "Backup_" plus
    ''' the database name ties the history entry to that database.
    ''' </summary>
    Private Sub ShowNotification(ByVal DbName As String, ByVal caption As String, ByVal message As String, ByVal ex As Exception)
        Dim vm = New ToastNotificationViewModel()
        vm.Caption = caption
        vm.HistoryItem = New HistoryItem(HistoryItem.ItemCategory.Notification)
        vm.Text = message
        If ex Is Nothing Then
            vm.Image = SettingsHelper.CreateCoreImageUri("database_backup_48.png", "")
            vm.HistoryItem.Icon = "database_backup_16.png"
        Else
            vm.Image = SettingsHelper.CreateCoreImageUri("error_48.png", "")
            vm.HistoryItem.Icon = "error_16.png"
        End If
        With vm.HistoryItem
            .Type = 999
            If ex Is Nothing Then
                .Description = message
            Else
                .Description = message
                .Details = ex.Message
            End If
            .Id = "Backup_" & DbName
        End With
        Settings.HostingEnvironment.ShowNotificationAsync(vm)
    End Sub
    ''' <summary>
    ''' The result is stored as the zip comment: database name, caption, the uncompressed size
    ''' Processor reads for File, and the current user. It must be called before the .bak may be
    ''' deleted.
    ''' </summary>
    Private Function GenerateZipComment(ByVal Processor As Processor, ByVal DBName As String, ByVal File As String, ByVal Comment As String) As String
        Dim docwriter As New DocumentBodyWriter
        docwriter.WriteString("DBNAME", DBName)
        docwriter.WriteString("CAPTION", Comment)
        docwriter.WriteString("UNCOMPSIZE", CStr(Processor.GetBackupFileUncompSize(File)))
        docwriter.WriteString("USER", UserName)
        Return docwriter.Body
    End Function

    ''' <summary>
    ''' The token is cancelled only while Processing. The button disables itself, so Stop acts once.
    ''' </summary>
    Private Sub ButtonCancel_Click(sender As Object, e As RoutedEventArgs) Handles ButtonCancel.Click
        If ButtonCancel.IsEnabled Then
            If Me.state <> ProgressState.Finished Then
                ButtonCancel.IsEnabled = False
                ButtonCancel.Content = Core.Resources.Aborting
                Cancelling.Visibility = Visibility.Visible
                If Me.state = ProgressState.Processing Then
                    cts.Cancel()
                End If
                Me.state = ProgressState.Aborting
            End If
        End If
    End Sub
    ''' <summary>
    ''' The user cannot close the window mid-backup. Start sets Finished and then closes the window
    ''' itself.
    ''' </summary>
    Private Sub Window_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        If Me.state <> ProgressState.Finished Then
            e.Cancel = True
        End If
    End Sub
    ''' <summary>
    ''' Example: 75 seconds elapsed shows "01:15". Only minutes and seconds are shown, so after an
    ''' hour the display wraps back to "00:xx".
    ''' </summary>
    Private Sub TimerEventHandler(sender As Object, e As EventArgs)
        Dim Duration = Date.Now - StartTime
        TimeBlock.Text = Duration.ToString("mm\:ss")
    End Sub
    ''' <summary>
    ''' A caller passes UIMode True when off the UI thread. The flag is cleared and the same value
    ''' is re-sent synchronously through the dispatcher at Render priority; that second call sets
    ''' the 0 to 100 bar.
    ''' </summary>
    Public Sub Report(value As ProgressIndicationValue) Implements IProgress(Of ProgressIndicationValue).Report
        If value.UIMode Then
            value.UIMode = False
            Me.Dispatcher.Invoke(New Action(Of ProgressIndicationValue)(AddressOf Report), DispatcherPriority.Render, value)
            Return
        End If
        ProgressBar.Value = value.Percent
    End Sub
    ''' <summary>
    ''' Errors stay inside this Async Sub. A cancellation ends the loop without a toast. Any other
    ''' error shows one error toast for the current database and skips the remaining ones. Both
    ''' paths reach the cleanup at the end.
    ''' </summary>
    Private Async Sub Start()
        If SettingsHelper.IsOSVersionWindows7OrGreater Then
            ' A fresh application ID gives this window its own taskbar identity, separate from the
            ' host window.
            Microsoft.WindowsAPICodePack.Taskbar.TaskbarManager.Instance.SetApplicationIdForSpecificWindow(Me, Guid.NewGuid.ToString)
        End If
        ' Declared outside the Try so the Catch can name the database that failed. It stays empty
        ' if the failure comes before the loop.
        Dim DBName As String = String.Empty
        Try
            Me.state = ProgressState.Processing
            For Each DBName In DbNames
                ' The master database goes to the master SQL server and all others to the regular
                ' server. Both connections open the "master" catalog.
                If DBName.ToUpper = SettingsHelper.SQLMasterDB.ToUpper Then
                    Connection = Settings.HostingEnvironment.BOS.ConnectionManager.CreateConnection("master", Settings.HostingEnvironment.BOS.MasterSQLServer, False)
                    BackupPath = Settings.HostingEnvironment.BOS.CSBase.GetBackupDirectory(Settings.HostingEnvironment.BOS.MasterSQLServer)
                Else
                    Connection = Settings.HostingEnvironment.BOS.ConnectionManager.CreateConnection("master", Settings.HostingEnvironment.BOS.SqlServer, False)
                    BackupPath = Settings.HostingEnvironment.BOS.CSBase.GetBackupDirectory(Settings.HostingEnvironment.BOS.SqlServer)
                End If
                Using Connection
                    Dim processor As New Processor(Connection, BackupPath)
                    ' Resets the stage images to disabled so each database's progress display
                    ' starts over.
                    Me.ArrowToZipImage.Source = Settings.GetImage("arrow_right_16_disabled.png", False, "")
                    Me.ZipImage.Source = Settings.GetImage("zip_32_disabled.png", False, "")
                    If Me.TransferMode = TransferModes.DropBox Then
                        Me.ArrowToDropBoxImage.Source = Settings.GetImage("arrow_right_16_disabled.png", False, "")
                        Me.DropBoxImage.Source = Settings.GetImage("DropBox_32_disabled.png", False, "")
                    ElseIf Me.TransferMode = TransferModes.LocalDirectory Then
                        Me.ArrowToDropBoxImage.Source = Settings.GetImage("arrow_right_16_disabled.png", False, "")
                        Me.DropBoxImage.Source = Settings.GetImage("folder_open_32_disabled.png", False, "")
                    End If
                    TB_DBName.Text = DBName
                    Dim Comment = Core.Resources.OptionAutoBackUpTab
                    ' With Georgian localization, the caption is taken from the ka-GE resources.
                    If SettingsHelper.Localization = Localizations.Georgia Then
                        Dim cultureInfo = New CultureInfo("ka-GE")
                        Comment = Core.Resources.ResourceManager.GetString("OptionAutoBackUpTab", cultureInfo)
                    End If
                    Dim CreationDate = Date.Now
                    ' The name is the database name, date and time joined by spaces. FileName has
                    ' no extension; ".bak" and BackupsExtension are appended where needed.
                    Dim BackupFileName = DBName & " " & CreationDate.FormatYYYYMMDD & " " & CreationDate.FormatHHMMSS
                    Dim FileName = BackupPath & "\" & BackupFileName
                    Await processor.CreateBackupFile(DBName, BackupFileName, Me)
                    If cts.IsCancellationRequested Then
                        'This also covers when CreateBackupFile method is cancelled
                        processor.DeleteBackupFile(FileName & ".bak")
                        cts.Token.ThrowIfCancellationRequested()
                    End If
                    Me.ArrowToZipImage.Source = Settings.GetImage("arrow_right_16.png", False, "")
                    Me.ZipImage.Source = Settings.GetImage("zip_32.png", False, "")
                    ' With no transfer stage, Stop is disabled once the .bak exists.
                    If TransferMode = TransferModes.None Then
                        Me.ButtonCancel.IsEnabled = False
                    End If

                    Dim zipCmnt = GenerateZipComment(processor, DBName, FileName, Comment)

                    ' Local databases are zipped synchronously; others are awaited.
                    If SettingsHelper.IsLocalDatabase Then
                        processor.CreateBackupZIPLocal(FileName, zipCmnt, Me)
                    Else
                        Await processor.CreateBackupZIP(FileName, zipCmnt, Me)
                    End If
                    ' For a non-local database whose SQL objects are not up to date, the .bak is
                    ' kept beside the archive.
                    If SettingsHelper.IsLocalDatabase OrElse Settings.HostingEnvironment.BOS.CSBase.IsSqlObjectsUpToDate(Connection, DBName) Then
                        processor.DeleteBackupFile(FileName & ".bak")
                    End If
                    ' The date is recorded before the cancellation check, so a Stop during zipping
                    ' still counts the backup but skips the transfer.
                    Settings.HostingEnvironment.BOS.CSBase.UpdateDBLastBackupDate(DBName, CreationDate)
                    cts.Token.ThrowIfCancellationRequested()
                    If TransferMode = TransferModes.DropBox Then
                        Me.ArrowToDropBoxImage.Source = Settings.GetImage("arrow_right_16.png", False, "")
                        ' Returns the destination paths that UploadToDropBox consumes along with
                        ' the final file name.
                        Dim DestinationPaths = Await processor.PrepareFileForUpload(FileName & CommonConstants.BackupsExtension, 100000, 10, Me, cts.Token)
                        Me.DropBoxImage.Source = Settings.GetImage("DropBox_32.png", False, "")
                        Using dbx = New DropboxClient(AccessToken)
                            Await processor.UploadToDropBox(dbx, DestinationPaths, BackupFileName & CommonConstants.BackupsExtension, Me, cts.Token)
                        End Using
                    ElseIf TransferMode = TransferModes.LocalDirectory Then
                        Me.ArrowToDropBoxImage.Source = Settings.GetImage("arrow_right_16.png", False, "")
                        Me.DropBoxImage.Source = Settings.GetImage("folder_open_32.png", False, "")
                        ' The copy keeps the same file name, now under the configured local
                        ' folder.
                        Dim destinationFile = Path.Combine(LocalDirectoryPath, BackupFileName) & CommonConstants.BackupsExtension
                        Await processor.CopyLocal(FileName & CommonConstants.BackupsExtension, destinationFile, 100000, Me, cts.Token)
                    End If
                    ' One success toast is shown per completed database.
                    ShowNotification(DBName, Core.Resources.Backup, String.Format(Core.Resources.BackUpCompleted, DBName), Nothing)
                End Using
            Next
        Catch ex As OperationCanceledException
        Catch ex As Exception
            ShowNotification(DBName, Core.Resources.Backup, String.Format("{0}: {1}", DBName, ex.Message), ex)
        End Try
        ' Setting Finished lets Window_Closing allow the Close below, and the host's reference to
        ' this window is cleared.
        Me.timer.Stop()
        Me.state = ProgressState.Finished
        Settings.HostingEnvironment.AutoBackupWindow = Nothing
        Me.Close()
    End Sub
End Class
