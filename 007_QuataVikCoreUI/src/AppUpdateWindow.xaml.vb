' Shows an update dialog that first asks the cloud service whether a newer version exists for the
' request's application version, then uses the update controller to gather release notes, download
' the package and report that it is ready to install. Progress runs through a small state machine:
' each handler sets State and calls SetUI, which maps that state to button labels, enabled
' buttons, images and status text. The server check runs on a BackgroundWorker that hands its
' result back through two fields. The controller's check and download are asynchronous, with
' handlers attached just before each call and detached in its completion handler.
Imports System.ComponentModel
Imports QuataVik.Cloud.Client.AS7X
Imports Kjs.AppLife.Update.Controller

Public Class AppUpdateWindow

    ''' <summary>
    ''' Builds the UI texts, picks controller settings from the system type and, for Trade and
    ''' Accountant, the localization, then queues the first check.
    ''' </summary>
    Public Sub New(AppUpdateRequest As UpdateRequest)
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        Me.AppUpdateRequest = AppUpdateRequest
        Me.Owner = HostingEnvironment()
        SetFonts(Me)
        Title = Core.Resources.UpdateSystem

        TBApplicationName.Text = HostingEnvironment.ApplicationName
        TBCurrentVersion.Text = Core.Resources.Version & " " & AppUpdateRequest.ApplicationVersion
        ' With no serial number the key line is hidden rather than left showing only the label.
        If String.IsNullOrWhiteSpace(AppUpdateRequest.KeySerialNumber) Then
            TBKey.Visibility = Windows.Visibility.Collapsed
        Else
            TBKey.Text = Core.Resources.HardwareKey & " " & AppUpdateRequest.KeySerialNumber
        End If
        TBUpdateInformation.Text = Core.Resources.UpdateInformation
        LIVersion.Label = Core.Resources.VersionCapital
        LIPublished.Label = Core.Resources.Published
        LISize.Label = Core.Resources.Size
        LISummary.Label = Core.Resources.Details
        CancelButton.Content = Core.Resources.Cancel

        ' The state must be set before SetUI, because SetUI reads State to decide buttons and
        ' images.
        State = UpdateState.ReadyToCheckUpdate
        SizeCalculator.ConfigureLine(Me, Line1)
        SetUI()
        ' Each supported system type gets its own application id, signing key and update location,
        ' and any other type stops construction with an exception.
        If SettingsHelper.SystemType = SystemTypes.SalesManagement Then
            Controller = New UpdateController()
            Controller.ApplicationId = New Guid("00000000-0000-0000-0000-000000000001")
            Controller.PublicKeyToken = "<RSAKeyValue><Modulus>PUBLIC_KEY_PLACEHOLDER</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"
            Controller.UpdateLocation = "http://update.vendor.example/sm7/"
            Controller.UseHostAssemblyVersion = False
            Controller.ElevationType = UpdateElevationType.Auto
        ElseIf SettingsHelper.SystemType = SystemTypes.Trade Then
            Controller = New UpdateController()
            If SettingsHelper.Localization = Localizations.Armenia Then
                Controller.ApplicationId = New Guid("00000000-0000-0000-0000-000000000002")
                Controller.PublicKeyToken = "<RSAKeyValue><Modulus>PUBLIC_KEY_PLACEHOLDER</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"
                Controller.UpdateLocation = "http://update.vendor.example/trade7/"
            Else
                Controller.ApplicationId = New Guid("00000000-0000-0000-0000-000000000003")
                Controller.PublicKeyToken = "<RSAKeyValue><Modulus>PUBLIC_KEY_PLACEHOLDER</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"
                Controller.UpdateLocation = "http://update.partner.example/trade7/"
            End If

            Controller.UseHostAssemblyVersion = False
            Controller.ElevationType = UpdateElevationType.Auto
        ElseIf SettingsHelper.SystemType = SystemTypes.Accountant Then
            Controller = New UpdateController()
            If SettingsHelper.Localization = Localizations.Armenia Then
                Controller.ApplicationId = New Guid("00000000-0000-0000-0000-000000000004")
                Controller.PublicKeyToken = "<RSAKeyValue><Modulus>PUBLIC_KEY_PLACEHOLDER</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"
                Controller.UpdateLocation = "http://update.vendor.example/accountant7/"
            Else
                Controller.ApplicationId = New Guid("00000000-0000-0000-0000-000000000005")
                Controller.PublicKeyToken = "<RSAKeyValue><Modulus>PUBLIC_KEY_PLACEHOLDER</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"
                Controller.UpdateLocation = "http://update.partner.example/accountant7/"
            End If

            Controller.UseHostAssemblyVersion = False
            Controller.ElevationType = UpdateElevationType.Auto
        ElseIf SettingsHelper.SystemType = SystemTypes.MarketPlace Then
            Controller = New UpdateController()
            Controller.ApplicationId = New Guid("00000000-0000-0000-0000-000000000006")
            Controller.PublicKeyToken = "<RSAKeyValue><Modulus>PUBLIC_KEY_PLACEHOLDER</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"
            Controller.UpdateLocation = "http://update.vendor.example/marketplace7/"
            Controller.UseHostAssemblyVersion = False
            Controller.ElevationType = UpdateElevationType.Auto
        Else
            Throw New ASException("Invalid system type")
        End If
        ' Set after the branches so it applies to every system type; an unsupported type never
        ' reaches it because of the throw above.
        Controller.AutoDetectProxy = SettingsHelper.AutoDetectProxyForUpdater
        Worker = New BackgroundWorker()
        ' Queued on the dispatcher rather than called directly, so the check starts only after the
        ' constructor has returned and the window is running its message loop.
        Dispatcher.BeginInvoke(New Action(AddressOf CheckUpdates))
    End Sub

    ''' <summary>
    ''' Drives SetUI. The usual order is ReadyToCheckUpdate, GetUpdateInfo, ReadyToDownload,
    ''' Downloading, ReadyToApplyUpdate; ForcedKeyUpdate, VersionInfoNoFound and DownloadError leave
    ''' only Cancel enabled.
    ''' </summary>
    Private Enum UpdateState
        ReadyToCheckUpdate
        GetUpdateInfo
        ForcedKeyUpdate
        ReadyToDownload
        VersionInfoNoFound
        Downloading
        DownloadError
        ReadyToApplyUpdate
    End Enum
    Private State As UpdateState

    Private AppUpdateRequest As UpdateRequest
    Public Property Controller As UpdateController

    Private WithEvents Worker As BackgroundWorker
    ''' <summary>
    ''' Also called from OkButton_Click when the user asks to check again. If RunWorkerAsync throws,
    ''' for example because the worker is still busy, the dialog falls back to the Check button.
    ''' </summary>
    Private Sub CheckUpdates()
        Try
            State = UpdateState.GetUpdateInfo
            TBUpdateState.Text = Core.Resources.CheckForUpdates
            SetUI()
            Worker.RunWorkerAsync()
        Catch ex As Exception
            HostingEnvironment.ErrorHandler(ex)
            TBUpdateState.Text = ""
            State = UpdateState.ReadyToCheckUpdate
            SetUI()
        End Try

    End Sub
    ''' <summary>
    ''' Written by Worker_DoWork on the worker thread and read by Worker_RunWorkerCompleted on the
    ''' UI thread; the completed event runs only after DoWork has finished.
    ''' </summary>
    Private message As String
    Private appUpdateResponse As UpdateResponse

    Private Sub Worker_DoWork(sender As Object, e As DoWorkEventArgs) Handles Worker.DoWork
        ' Applies the application's culture name to the worker thread before the cloud call runs.
        SettingsHelper.SetCurrentThreadCulture(SettingsHelper.GetCurrentCultureName())
        ' Both fields are cleared first so a result or error left over from an earlier check can't
        ' be mistaken for this one.
        message = ""
        appUpdateResponse = Nothing
        Try
            Using Client As New Cloud.Client.CloudClient("", SettingsHelper.B2BCloudBaseAddress)
                appUpdateResponse = Client.AS7X.CheckApplicationUpdate(AppUpdateRequest)
            End Using
        Catch ex As Exception
            ' Only the message is kept; the completed handler shows it in a message box instead of
            ' treating the null response as "no updates".
            message = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the UI thread. Reaching the end with a null response and no message is shown as "no
    ''' updates found".
    ''' </summary>
    Private Sub Worker_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles Worker.RunWorkerCompleted
        Try
            If appUpdateResponse IsNot Nothing Then
                If appUpdateResponse.isAvailalble Then
                    ' When an update exists and no forced key update is required, the state stays
                    ' GetUpdateInfo, so buttons remain disabled until the controller's own check
                    ' completes.
                    If Not appUpdateResponse.forcedKeyUpdate Then
                        TBUpdateState.Text = Core.Resources.UpdateAvailable
                        TBVersion.Text = appUpdateResponse.RecommendVesion
                        ' Attached per call and removed in Controller_CheckForUpdateCompleted, so
                        ' repeated checks don't stack handlers.
                        AddHandler Controller.CheckForUpdateCompleted, AddressOf Controller_CheckForUpdateCompleted
                        Controller.CheckForUpdateAsync()
                    Else
                        State = UpdateState.ForcedKeyUpdate
                        ' The server's own message explains the forced key update; the state keeps
                        ' OK disabled.
                        TBUpdateState.Text = appUpdateResponse.Message
                    End If
                Else
                    TBUpdateState.Text = Core.Resources.NoUpdatesAreFound
                    State = UpdateState.ReadyToCheckUpdate
                End If
            Else
                If String.IsNullOrWhiteSpace(message) Then
                    TBUpdateState.Text = Core.Resources.NoUpdatesAreFound
                Else
                    MessageBox.Show(message, Core.Resources.CheckForUpdates)
                    TBUpdateState.Text = ""
                End If
                State = UpdateState.ReadyToCheckUpdate
            End If
            SetUI()
        Catch ex As Exception
            HostingEnvironment.ErrorHandler(ex)
            TBUpdateState.Text = ""
            State = UpdateState.ReadyToCheckUpdate
            SetUI()
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the text before the first space and turns a dot-like separator character into a
    ''' period, so "7.2.1 (build)" becomes Version 7.2.1. Version.Parse throws FormatException on
    ''' text that isn't a version.
    ''' </summary>
    Private Shared Function ParseVersion(str As String) As Version
        Return Version.Parse(str.Split(" ")(0).Replace("․"c, "."c))
    End Function

    ''' <summary>
    ''' First resets both animations to hidden and the static image to visible, so each case only
    ''' sets what differs from that baseline.
    ''' </summary>
    Private Sub SetUI()
        DownloadAnimation48.Visibility = Windows.Visibility.Collapsed
        checkingAnimation48.Visibility = Windows.Visibility.Collapsed
        popupStaticImage.Visibility = Windows.Visibility.Visible
        Select Case State
            Case UpdateState.ReadyToCheckUpdate
                OkButton.IsEnabled = True
                CancelButton.IsEnabled = True
                OkButton.Content = Core.Resources.Check
                ' Compares the status text against the resource string to tell "nothing found"
                ' apart from a fresh or failed check.
                If TBUpdateState.Text = Core.Resources.NoUpdatesAreFound Then
                    popupStaticImage.Source = GetImage("accept_48.png")
                Else
                    popupStaticImage.Source = GetImage("checking_update_48.png")
                End If
                Exit Select
            Case UpdateState.GetUpdateInfo
                OkButton.IsEnabled = False
                CancelButton.IsEnabled = False
                checkingAnimation48.Visibility = Windows.Visibility.Visible
                popupStaticImage.Visibility = Windows.Visibility.Collapsed
                Exit Select
            Case UpdateState.ForcedKeyUpdate
                OkButton.IsEnabled = False
                CancelButton.IsEnabled = True
                popupStaticImage.Source = GetImage("error_48.png")
                Exit Select
            Case UpdateState.ReadyToDownload
                OkButton.IsEnabled = True
                CancelButton.IsEnabled = True
                popupStaticImage.Source = GetImage("software_update_available_48.png")
                OkButton.Content = Core.Resources.Download
                Exit Select
            Case UpdateState.VersionInfoNoFound
                OkButton.IsEnabled = False
                CancelButton.IsEnabled = True
                popupStaticImage.Source = GetImage("error_48.png")
                ' Reads appUpdateResponse, which is set in every path that leads to this state.
                TBUpdateState.Text = String.Format(Core.Resources.UpdateDescriptionNotFound, appUpdateResponse.RecommendVesion)
                Exit Select
            Case UpdateState.Downloading
                OkButton.IsEnabled = False
                CancelButton.IsEnabled = True
                DownloadAnimation48.Visibility = Windows.Visibility.Visible
                popupStaticImage.Visibility = Windows.Visibility.Collapsed
                ' Progress starts at 0% here; Controller_DownloadUpdateProgressChanged then
                ' overwrites the text with each report.
                TBUpdateState.Text = Core.Resources.Downloaded & " 0%"
                Exit Select
            Case UpdateState.DownloadError
                OkButton.IsEnabled = False
                CancelButton.IsEnabled = True
                popupStaticImage.Source = GetImage("error_48.png")
                TBUpdateState.Text = Core.Resources.DownloadError
                Exit Select
            Case UpdateState.ReadyToApplyUpdate
                OkButton.IsEnabled = True
                CancelButton.IsEnabled = True
                popupStaticImage.Source = GetImage("software_update_available_48.png")
                TBUpdateState.Text = Core.Resources.ReadyToInstallUpdate
                OkButton.Content = Core.Resources.Install
                Exit Select
        End Select
    End Sub


    ''' <summary>
    ''' A running worker blocks closing, because its completed handler still updates this window.
    ''' Otherwise a pending controller operation is cancelled, and its completion handler sees
    ''' Cancelled and returns without touching the UI.
    ''' </summary>
    Private Sub AppUpdateWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        If Worker.IsBusy Then
            e.Cancel = True
        Else
            If Controller.IsBusy Then Controller.CancelAsync()
        End If
    End Sub

    ''' <summary>
    ''' An error returns to ReadyToCheckUpdate. A cancellation returns without changing the state,
    ''' which happens when the window is closing.
    ''' </summary>
    Private Sub Controller_CheckForUpdateCompleted(sender As Object, e As CheckForUpdateCompletedEventArgs)
        RemoveHandler Controller.CheckForUpdateCompleted, AddressOf Controller_CheckForUpdateCompleted
        If e.Error IsNot Nothing Then
            HostingEnvironment.ErrorHandler(e.Error)
            TBUpdateState.Text = ""
            State = UpdateState.ReadyToCheckUpdate
            SetUI()
            Return
        ElseIf e.Cancelled Then
            Return
        End If
        If e.Result Then
            ' Both versions pass through ParseVersion because the server and the request may carry
            ' extra text after the version number.
            Dim recommendedVersion As Version = ParseVersion(appUpdateResponse.RecommendVesion)
            Dim currentVersion As Version = ParseVersion(AppUpdateRequest.ApplicationVersion)
            Dim i As Integer, aUpdate As UpdateInformation
            Dim BsVer_Details As New System.Text.StringBuilder
            Dim Can_Update As Boolean
            ' Walks the controller's update list from the last index down, prepending each kept
            ' summary so the text keeps list order. It stops at the entry equal to the recommended
            ' version, so entries at lower indexes are never examined. For example, with [7.3,
            ' 7.2], current 7.1 and recommended 7.3, it keeps 7.2, then 7.3, and the text reads
            ' 7.3 first, then 7.2.
            For i = Controller.AllUpdates.Count - 1 To 0 Step -1
                aUpdate = Controller.AllUpdates(i)
                ' Entries strictly between the current and recommended versions add their notes
                ' but are not chosen as the update.
                If (currentVersion < aUpdate.Version) AndAlso ((aUpdate.Version < recommendedVersion)) Then
                    BsVer_Details.Insert(0, vbCrLf)
                    BsVer_Details.Insert(0, vbCrLf)
                    BsVer_Details.Insert(0, aUpdate.SimpleSummary)
                ElseIf (aUpdate.Version = recommendedVersion) Then
                    BsVer_Details.Insert(0, vbCrLf)
                    BsVer_Details.Insert(0, vbCrLf)
                    BsVer_Details.Insert(0, aUpdate.SimpleSummary)
                    Can_Update = True
                    If currentVersion >= aUpdate.Version Then
                        Controller.Version = New Version(aUpdate.Version.Major, 0, 0, 0)
                    Else
                        Controller.Version = currentVersion
                    End If

                    Controller.CurrentUpdate = aUpdate
                    Exit For

                End If

            Next

            ' Without a list entry equal to the recommended version there is no CurrentUpdate to
            ' describe, so the dialog shows the "description not found" message.
            If Can_Update Then
                TBPublished.Text = Controller.CurrentUpdate.PostedDate.ToString("d MMM yyyy")
                TBSize.Text = FormatBytes(Controller.CurrentUpdate.FileSize)
                TBSummary.Text = BsVer_Details.ToString
                State = UpdateState.ReadyToDownload
                SetUI()
            Else
                State = UpdateState.VersionInfoNoFound
                SetUI()
            End If
        Else
            State = UpdateState.VersionInfoNoFound
            SetUI()
        End If
    End Sub
    ''' <summary>
    ''' Picks the largest binary unit the value reaches and formats it with two decimals. For
    ''' example, 1536 becomes 1536 / 1024 = 1.5, shown as "1.50 KB" in the current culture's number
    ''' format. Negative sizes fall to Case Else and give an empty string.
    ''' </summary>
    Private Function FormatBytes(BytesCaller As Long) As String
        Try
            Select Case BytesCaller
                Case Is >= 1099511627776
                    FormatBytes = FormatNumber(BytesCaller / 1024 ^ 4, 2) & " TB"
                    'TB
                Case 1073741824 To 1099511627775
                    FormatBytes = FormatNumber(BytesCaller / 1024 ^ 3, 2) & " GB"
                    'GB
                Case 1048576 To 1073741823
                    FormatBytes = FormatNumber(BytesCaller / 1024 ^ 2, 2) & " MB"
                    'MB
                Case 1024 To 1048575
                    FormatBytes = FormatNumber(BytesCaller / 1024, 2) & " KB"
                    'KB
                Case 0 To 1023
                    FormatBytes = FormatNumber(CDbl(BytesCaller), 2) & " bytes"
                    'Bytes
                Case Else
                    FormatBytes = ""
            End Select
        Catch
            FormatBytes = ""
        End Try
    End Function

#Region "Upddate"
    ''' <summary>
    ''' The single OK button's action depends on the state. In any other state, a click does
    ''' nothing.
    ''' </summary>
    Private Sub OkButton_Click(sender As Object, e As Windows.RoutedEventArgs) Handles OkButton.Click
        If State = UpdateState.ReadyToCheckUpdate Then
            CheckUpdates()
        ElseIf State = UpdateState.ReadyToDownload Then
            State = UpdateState.Downloading
            SetUI()
            ' Handlers are attached only for this download and removed in
            ' Controller_DownloadUpdateCompleted.
            AddHandler Controller.DownloadUpdateCompleted, AddressOf Controller_DownloadUpdateCompleted
            AddHandler Controller.DownloadUpdateProgressChanged, AddressOf Controller_DownloadUpdateProgressChanged
            Controller.DownloadUpdateAsync()

        ElseIf State = UpdateState.ReadyToApplyUpdate Then
            ' Setting DialogResult closes the dialog with True; the window does not install the
            ' update itself but leaves that to the code that showed it.
            DialogResult = True
        End If
    End Sub



    Private Sub Controller_DownloadUpdateProgressChanged(sender As Object, e As DownloadUpdateProgressChangedEventArgs)
        TBUpdateState.Text = Core.Resources.Downloaded & " " & e.ProgressPercentage & "%"
    End Sub

    ''' <summary>
    ''' A cancelled download leaves the state at Downloading, since cancellation comes from the
    ''' window closing. An error moves to DownloadError, where only Cancel is enabled.
    ''' </summary>
    Private Sub Controller_DownloadUpdateCompleted(sender As Object, e As AsyncCompletedEventArgs)
        RemoveHandler Controller.DownloadUpdateCompleted, AddressOf Controller_DownloadUpdateCompleted
        RemoveHandler Controller.DownloadUpdateProgressChanged, AddressOf Controller_DownloadUpdateProgressChanged
        If e.Error IsNot Nothing Then
            HostingEnvironment.ErrorHandler(e.Error)
            State = UpdateState.DownloadError
            SetUI()
        ElseIf e.Cancelled Then
            Return
        Else
            State = UpdateState.ReadyToApplyUpdate
            SetUI()
        End If
    End Sub
#End Region
End Class
