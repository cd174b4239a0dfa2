' Runs a single Dropbox export or import of a database backup inside a modal progress window. The
' constructor builds a BackupRestore.Processor for the given server. Loaded fills in the text and
' the progress bar, and the first Activated event starts the asynchronous transfer. The window
' implements IProgress, so the Processor pushes percentages straight into the bar while a
' dispatcher timer shows the elapsed time. A shared CancellationTokenSource links the Cancel
' button to the running calls. The state field blocks closing until the work ends, and the work
' then closes the window by setting DialogResult.
Option Strict On

Imports System.OperationCanceledException
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports DevExpress.Xpf.LayoutControl
Imports QuataVik.Core.BackupRestore
Imports DevExpress.Xpf.Editors
Imports Dropbox.Api

Public Class DropBoxTransferProgressWindow
    Inherits DevExpress.Xpf.Core.DXWindow
    Implements IProgress(Of BackupRestore.ProgressIndicationValue)

    ''' <summary>
    ''' The states run Started, then Processing once the transfer begins, then Finished. Cancel
    ''' moves the state to Aborting.
    ''' </summary>
    Private Enum ProgressState
        Started
        Processing
        Finished
        Aborting
    End Enum

    Private Processor As BackupRestore.Processor

    Private Request As BackupRestore.Request

    Private timer As Windows.Threading.DispatcherTimer
    Private StartTime As Date

    Private state As ProgressState

    ''' <summary>
    ''' This must be set before the window is first activated, because that handler creates the
    ''' DropboxClient from it.
    ''' </summary>
    Public Property AccessToken As String

    Public Sub New(ServerName As String, Request As BackupRestore.Request)
        InitializeComponent()
        Me.Request = Request
        Initialize(ServerName)
    End Sub

    Private Sub Initialize(ServerName As String)
        Owner = CType(HostingEnvironment, Window)
        ' The connection targets the "master" database on the given server, together with that
        ' server's backup directory.
        Processor = New BackupRestore.Processor(HostingEnvironment.BOS.ConnectionManager.CreateConnection("master", ServerName, False), HostingEnvironment.BOS.CSBase.GetBackupDirectory(ServerName))
        ' Activated fires every time the window gains focus, so this flag makes the transfer start
        ' only once.
        firstCall = True

        cts = New CancellationTokenSource()

        StartTime = Date.Now

        TimeBlock.Text = "00:00"

        state = ProgressState.Started

        ' This constructor overload starts the timer immediately, so it ticks every 50 ms on the
        ' window's dispatcher from construction on.
        timer = New Windows.Threading.DispatcherTimer(New TimeSpan(0, 0, 0, 0, 50), Windows.Threading.DispatcherPriority.Normal, AddressOf TimerEventHandler, Dispatcher)

        SetFonts(Me)
    End Sub

    Private Sub TimerEventHandler(sender As Object, e As EventArgs)
        ' For example, 75 seconds elapsed shows as "01:15". Hours aren't part of the format.
        Dim Result As TimeSpan = Date.Now.Subtract(StartTime)
        TimeBlock.Text = Result.ToString("mm\:ss")
    End Sub

    Private Sub ButtonCancel_Click(sender As Object, e As RoutedEventArgs) Handles ButtonCancel.Click
        ' Cancel acts only once, because the button is disabled. The token is cancelled only while
        ' Processing, since no call holds it before then.
        If ButtonCancel.IsEnabled AndAlso state <> ProgressState.Finished Then
            ButtonCancel.IsEnabled = False
            ButtonCancel.Content = QuataVik.Core.Resources.Aborting
            If state = ProgressState.Processing Then cts.Cancel()
            state = ProgressState.Aborting
        End If
    End Sub

    Private Sub BackupRestoreProgressWindowNew_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' Setting DialogResult closes the window and raises this event, which is why every path
        ' sets Finished before it assigns DialogResult.
        If state <> ProgressState.Finished Then e.Cancel = True
    End Sub

    Private Sub BackupRestoreProgressWindowNew_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ConstructUI()
    End Sub

    Private Sub ConstructUI()
        ' Import sets no title of its own, so the window keeps the title it already has.
        Select Case Request.Mode

            Case RequestModes.ExportToDropBox
                Title() = QuataVik.Core.Resources.ExportToDropBox
                ProggressInfo.Text = QuataVik.Core.Resources.Database + " - " + Request.DBName + vbNewLine + QuataVik.Core.Resources.Comment + " - " + Request.DBCaption.Trim() + vbNewLine + QuataVik.Core.Resources.File + " - " + Request.FileName + vbNewLine + QuataVik.Core.Resources.CompressedSize + " - " + CStr(Request.CompSize)

            Case RequestModes.ImportFromDropBox
                ProggressInfo.Text = QuataVik.Core.Resources.File + " - " + Request.FileName + vbNewLine + QuataVik.Core.Resources.CompressedSize + " - " + CStr(Request.CompSize)

        End Select


        ButtonCancel.IsEnabled = True
        ButtonCancel.Content = QuataVik.Core.Resources.StopWord

        ProgressBar.Minimum = 0
        ProgressBar.Maximum = 100
        ProgressBar.Value = 0
        ProgressBar.ContentDisplayMode = ContentDisplayMode.Value
        ProgressBar.IsPercent = True
        ' With IsPercent and "p0", the 0 to 100 value is shown as a whole percentage.
        ProgressBar.DisplayFormatString = "p0"
    End Sub

    Public Sub Report(value As BackupRestore.ProgressIndicationValue) Implements IProgress(Of BackupRestore.ProgressIndicationValue).Report
        ' The Processor calls this during PrepareFileForUpload, UploadToDropBox,
        ' DownloadFromDropBox and ImportBackupFile, because the window is passed to each of them.
        ProgressBar.Value = value.Percent
    End Sub


    Private cts As CancellationTokenSource
    Private firstCall As Boolean

    ''' <summary>
    ''' As an Async Sub event handler, this returns to the dispatcher at each Await, so the window
    ''' stays responsive and Cancel can be clicked.
    ''' </summary>
    Private Async Sub BackupRestoreProgressWindowNew_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        If firstCall = True Then
            Try
                firstCall = False
                state = ProgressState.Processing
                If Request.Mode = RequestModes.ExportToDropBox Then
                    Dim DBFile As String = Processor.BackupPath + "\" + Request.FileName
                    ' The backup file is first prepared into a list of files, and then that list
                    ' is uploaded under the request's file name.
                    Dim DBListFiles As List(Of String) = Await Processor.PrepareFileForUpload(DBFile, 100000, 10, Me, cts.Token)
                    Using client = New DropboxClient(AccessToken)
                        Await (Processor.UploadToDropBox(client, DBListFiles, Request.FileName, Me, cts.Token))
                    End Using
                ElseIf Request.Mode = RequestModes.ImportFromDropBox Then
                    Dim DBFiletmp As String = Nothing
                    Using client = New DropboxClient(AccessToken)
                        ' The download returns the path of a local file, and the client is
                        ' disposed before the import runs on that file.
                        DBFiletmp = Await (Processor.DownloadFromDropBox(client, Request.FileName, 100000, Me, cts.Token))
                    End Using
                    Await (Processor.ImportBackupFile(DBFiletmp, Request.FileName, 100000, Me, cts.Token))
                End If

                ' The state is set before DialogResult so that the Closing handler allows the
                ' close.
                state = ProgressState.Finished
                timer.Stop()
                DialogResult = True
            Catch _e As OperationCanceledException
                ' On cancellation the window closes with False and no error is shown.
                state = ProgressState.Finished
                timer.Stop()
                DialogResult = False
            Catch _e As Exception
                state = ProgressState.Finished
                DialogResult = False
                timer.Stop()
                ' Other failures close the window with False first, and then go to ErrorHandler.
                ErrorHandler(_e)
            End Try

        End If
    End Sub
End Class
