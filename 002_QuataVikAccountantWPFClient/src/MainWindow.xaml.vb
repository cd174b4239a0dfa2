' Hosts the accounting client's main window on top of MainWindowBase. The first Activated event
' runs the startup chain: hardware-key check, master database creation or upgrade, license token
' check, first-database creation and login. LogIn upgrades an old company database after a backup,
' builds access rights and navigation, and starts a background timer that checks for updates and
' imports exchange rates. Outside demo mode, a dispatcher timer pings the key every two minutes
' and closes the application once the key is lost. Shortcuts, ribbon buttons and history items
' open documents and views behind shared guards: SyncVar, the Options-window check and the
' logged-in state.
Imports QuataVik.Accountant.BusinessObjects
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Input
Imports System.Threading
Imports ASDocumentWindow = QuataVik.Accountant.WPFClient.DocumentWindow
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Accountant.BusinessObjects.Common.CommonConst
Imports QuataVik.Accountant.BusinessObjects.b2b
Imports QuataVik.Core
Imports QuataVik.Core.UI.Navigation
Imports QuataVik.Core.UI
Imports QuataVik.Core.UI.Ext
Imports Kjs.AppLife.Update.Controller
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Core
Imports System.Timers
Imports System.Diagnostics
Imports QuataVik.Cloud.Client

Partial Public Class MainWindow
  Inherits QuataVik.Core.UI.MainWindowBase

  ''' <summary>
  ''' Built anew on every login from mBOS; for non-admin users it is filled with per-command access
  ''' rights before navigation is set up.
  ''' </summary>
  Friend mUserAccessManager As UserAccessManager
  Friend mNavBarController As NavigationBarsController = New NavigationBarsController()

  ''' <summary>
  ''' Created in the constructor only when the config does not ask for demo mode, and left disabled
  ''' until the key check in the first activation succeeds.
  ''' </summary>
  Private TimerPing As System.Windows.Threading.DispatcherTimer
  ''' <summary>
  ''' First fires at the next midnight, then its interval is reset to one day so the current-date
  ''' prompt repeats daily.
  ''' </summary>
  Private TimerChangeCurrentDate As System.Windows.Threading.DispatcherTimer
  ''' <summary>
  ''' Set when the key is declared lost; the next ping tick then logs out and closes the window
  ''' instead of pinging.
  ''' </summary>
  Private mblnCloseOnNextTimer As Boolean

  ''' <summary>
  ''' Number of failed pings in a row before the user is prompted; with the two-minute ping interval
  ''' that is about ten minutes without the key.
  ''' </summary>
  Private Const KeyPingRetryCount As Int16 = 5
  ''' <summary>
  ''' Consecutive failed pings; any successful ping resets it to zero, and so does reaching the
  ''' prompt.
  ''' </summary>
  Private mPingRetries As Int16 = 0

  ''' <summary>
  ''' Once true, SetBarsStates adds the update button to the ribbon header; set by a manual check or
  ''' by the notifications timer.
  ''' </summary>
  Private UpdateAvailable As Boolean = False

  ''' <summary>
  ''' Kept apart from mBOS.DemoMode, which can switch to demo later when the key is missing; the
  ''' notifications timer uses this config value to decide whether to ask for updates.
  ''' </summary>
  Private IsDemoModeFromConfig As Boolean

  ''' <summary>
  ''' Created on login and cleared on logout; it also serves as the lock object that keeps
  ''' notification ticks from overlapping.
  ''' </summary>
  Private NotificationsProcessor As NotificationsProcessor
  ''' <summary>
  ''' A thread-pool timer, so its callback runs off the UI thread and must route any control changes
  ''' through a dispatcher.
  ''' </summary>
  Private NotificationsTimer As System.Threading.Timer

  ''' <summary>
  ''' The business objects server taken from Main.BOS; the BOS override returns this same instance.
  ''' </summary>
  Private mBOS As BusinessObjectsServer

  ''' <summary>
  ''' Holds the navigation window; its Tag keeps the module code to reopen when the panel is shown
  ''' again after logout or close.
  ''' </summary>
  Private mHomePanel As DocumentPanel
  ''' <summary>
  ''' Shows the wages calculation month; clicking it opens the wages date dialog.
  ''' </summary>
  Private WithEvents StatusBarWagesDate As BarStaticItem

  ''' <summary>
  ''' Lets the startup sequence in Activated run only on the first activation.
  ''' </summary>
  Private firstActivated As Boolean = True

  ''' <summary>
  ''' License string decoded from the key token; empty while no valid token is found, and appended
  ''' to the key info of update requests.
  ''' </summary>
  Private TokenLicense As String
  ''' <summary>
  ''' Last update-check response, shared by the manual check, the notifications timer and the update
  ''' button.
  ''' </summary>
  Private appUpdateResponse As QuataVik.Cloud.Client.AS7X.UpdateResponse
  Public Sub New()
    InitializeComponent()

    UI.Settings.InitHostingEnvironment(Me)
    mBOS = Main.BOS
    FontSize = UI.Settings.GetFontSize
    FontFamily = New FontFamily(UI.Settings.GetFontFamily)
    ThemeManager.SetTheme(Me, New Theme(UI.Settings.GetApplicationTheme))

    ' The wages date item is created in code and added to the left side of the status bar;
    ' RefreshWorkPeriodStatusBar fills its content and visibility after login.
    StatusBarWagesDate = New BarStaticItem With {.Content = "", .ItemMinWidth = 100, .AutoSizeMode = DevExpress.Xpf.Bars.BarItemAutoSizeMode.Content}
    RibbonStatusBar.LeftItemLinks.Add(StatusBarWagesDate.CreateLink())
    AddHandler StatusBarWagesDate.ItemClick, AddressOf ShowWagesCalcDate

    ' The home panel cannot float, maximize or dock; LogIn puts a MainNavigationWindow into it and
    ' ShowHomePanel inserts it as the first document tab.
    mHomePanel = New DocumentPanel With {.Name = "HomePage", .CaptionImage = Settings.GetImage("home_16.png"),
                                         .Caption = Core.Resources.HomePanel,
                                         .AllowFloat = False, .AllowMaximize = False, .AllowDock = False}

    RecentPanelBarItemLink.IsVisible = True

    BarButtonWebDownload.IsVisible = False
    BarButtonKB.IsVisible = False

    PanelsForClosing.Add(GetType(DashBoardWindow))

    BarButtonYouTube.IsVisible = False
    BarButtonWebDownload.IsVisible = False
    ' The update button is linked here only if UpdateAvailable is already set, which it is not yet
    ' at construction time.
    SetBarsStates()
    ' The working range defaults to the month so far: on the 15th, DateBegin is the 1st and
    ' DateEnd the 15th of the same month.
    CurrentDate = Date.Today
    DateBegin = DateSerial(CurrentDate.Year, CurrentDate.Month, 1)
    DateEnd = CurrentDate

    ' Only "1" turns demo mode on; "0" and any other value leave it off, and other values are also
    ' logged as a bad configuration.
    Dim conf_demomode As String = SettingsHelper.GetConfigValue("DemoMode")
    If conf_demomode = "1" Then
      IsDemoModeFromConfig = True
    ElseIf conf_demomode = "0" Then
      IsDemoModeFromConfig = False
    Else
      IsDemoModeFromConfig = False
      UI.Settings.GibraltarLogInformation("Invalid Configuration file", $"DemoMode value is {conf_demomode} ")
    End If
    mBOS.DemoMode = IsDemoModeFromConfig

    If (Not mBOS.DemoMode) Then
      ' The ping interval is 120000 ms, two minutes; the timer starts disabled because the key
      ' object only exists after the first activation.
      mblnCloseOnNextTimer = False
      ' Timer that triggers the ping
      TimerPing = New System.Windows.Threading.DispatcherTimer(New TimeSpan(0, 0, 0, 0, 120000), Windows.Threading.DispatcherPriority.Normal, New EventHandler(AddressOf TimerEventHandler), Dispatcher)
      TimerPing.IsEnabled = False
    End If

    ' The demo label and the key serial label are exclusive; the fallback to demo in Activated
    ' swaps them again at runtime.
    StatusBarDemoMode.IsVisible = IsDemoModeFromConfig
    StatusBarKeySerial.IsVisible = Not IsDemoModeFromConfig

    'Ծրագրի սիմվոլ
    Dim ImageConverter As ImageSourceConverter = New ImageSourceConverter()
    ' TryCast leaves the icon Nothing if the converter returns something that is not an
    ' ImageSource.
    Dim imgSource As ImageSource = TryCast(ImageConverter.ConvertFromString(SettingsHelper.AppIconPath), ImageSource)
    Me.Icon = imgSource

    BarButtonWebSite.LargeGlyph = GetIconImage(32)
    BarButtonAbout.Content = BusinessObjects.Resources.Resources.HlpAbout

    UI.Settings.SetCoreImages(BarManager)
    UI.Settings.SetCoreImages(RibbonPageHome)
    ' bind Font Size
    Dim fsBinding As System.Windows.Data.Binding = New System.Windows.Data.Binding()
    fsBinding.Converter = New UI.Converters.FontSizeConverter()
    SetBinding(Control.FontSizeProperty, fsBinding)
    ' Stays empty until ValidateToken finds a valid license.
    TokenLicense = ""
    ' Called without a database name, so the title is only the program name until a database is
    ' opened.
    setTitle()
  End Sub

  ''' <summary>
  ''' Runs the startup chain once, on the first activation. Each failing step closes the window or
  ''' returns early, so login and the timers run only when every earlier step passed. Any exception
  ''' closes the splash screen and goes to ErrorHandler.
  ''' </summary>
  Private Sub MainWindow_Activated(sender As Object, e As EventArgs) Handles Me.Activated
    If firstActivated Then
      firstActivated = False
      Try
        Dim _MasterDBVersGE As DBManagement.DBManagerBase.SQLMasterDBVersions

        If (Not mBOS.DemoMode) Then
          Try
            DXSplashScreen.SetState(Core.Resources.SearchingHardwareKey)
            ' Building the key object throws when no dongle is found, which leads to the Catch and
            ' its demo fallback; a key that is found but fails CheckKey closes the application
            ' instead.
            AccKey = New AccountantKey.AccountantKey
            Dim ErrorDescription As String = ""
            If Not AccountantKey.NetRockey4NDUtils.CheckKey(ErrorDescription) Then
              StoreKeyInfo()
              DXSplashScreen.Close()
              UI.MessageBox.Show(ErrorDescription, Core.Resources.ErrorWord, MessageBoxButton.OK, MessageBoxImage.Error)
              Close()
              Exit Sub
            End If
            ' Pinging starts only after a successful key check.
            TimerPing.IsEnabled = True

          Catch exx As Exception
            DXSplashScreen.SetState(Core.Resources.CantFindDongle)
            DXSplashScreen.Close()
            ' Yes switches this session to demo mode and swaps the status bar labels; No records
            ' the missing key in the registry and closes.
            If UI.MessageBox.Show(Core.Resources.FailedFindKeyConfirmTransitionToDemo, "", MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) = MessageBoxResult.Yes Then
              mBOS.DemoMode = True
              StatusBarDemoMode.IsVisible = True
              StatusBarKeySerial.IsVisible = False
            Else
              StoreKeyInfo()
              Close()
              Exit Sub
            End If
          End Try
        Else
          DXSplashScreen.SetState(Core.Resources.DemoVersion)
        End If

        ' Written after the demo decision, so the registry records demo, a missing key or the key
        ' serial.
        StoreKeyInfo()

        If DXSplashScreen.IsActive Then DXSplashScreen.SetState(Main.GetKeyInfo())

        ' The master database is upgraded from the version info that ExistsSQLMasterDB fills in
        ' when it exists, and created otherwise.
        Dim DBManager = BOS.DBManager()
        If DBManager.ExistsSQLMasterDB(_MasterDBVersGE) Then
          DBManager.UpgradeSQLMasterDB(_MasterDBVersGE)
        Else
          DBManager.CreateMasterDB(mBOS.Data().GetUsersDataProvider())
        End If

        ' License tokens are checked only with a real key; a failing ValidateToken has already
        ' shown its own message.
        If Not mBOS.DemoMode AndAlso Not ValidateToken() Then
          Close()
          Exit Sub
        End If

        ' With no database available, the user must create one first; cancelling leaves the window
        ' open with no login and no date timer.
        If BOS.GetAvailableDatabases(True).Count = 0 Then
          If DXSplashScreen.IsActive Then DXSplashScreen.Close()
          If New CreateFirstDatabaseDialog().Invoke("Default", "_70") = False Then
            Exit Sub
          End If
        End If
        If DXSplashScreen.IsActive Then DXSplashScreen.Close()
        Activate()

        LogIn()

        ' If the working date no longer matches today, for example when startup crossed midnight,
        ' the user is asked whether to move it.
        If CurrentDate <> Date.Today Then
          ConfirmCurDateChange()
        End If

        ' The first interval is the time left until midnight: at 22:30 it is 1 hour 30 minutes;
        ' the handler then switches to a one-day interval.
        TimerChangeCurrentDate = New System.Windows.Threading.DispatcherTimer(Date.Today.AddDays(1) - DateTime.Now, Windows.Threading.DispatcherPriority.Normal, New EventHandler(AddressOf TimerChangeCurDateEventHandler), Dispatcher)

        ' FindResource throws if the template is absent, and the Catch reports that.
        StatusBarNewNotifications.GlyphTemplate = CType(Application.Current.FindResource("NotificationTemplate"), DataTemplate)

      Catch ex As Exception
        If DXSplashScreen.IsActive Then DXSplashScreen.Close()
        ErrorHandler(ex)
      End Try
    End If
  End Sub

  ''' <summary>
  ''' Decides whether the program may run with the current key. A key whose own version is valid
  ''' passes at once; otherwise a license from a token is needed, taken first from the master
  ''' database and then from the cloud service. If the cloud has no token, the key is registered
  ''' there and the check fails. Returns False with no key, on an invalid license, and after an
  ''' exception, which also closes the window.
  ''' </summary>
  Private Function ValidateToken() As Boolean
    If Not IsNothing(AccKey) Then
      If AccKey.VersionIsValid Then Return True

      Try
        Using conn = BOS.ConnectionManager.CreateSQLMasterDBConnection
          Dim tokenManager = New AppKeyTokensManager(conn)
          Dim token = tokenManager.Token(AccKey.SerialNumber)
          Dim tokenData As Dictionary(Of String, String)
          ' A stored token is decoded with the key serial; if its license does not match the key,
          ' the cached license is dropped and the cloud is asked.
          If Not String.IsNullOrWhiteSpace(token) Then
            tokenData = AppKeyTokensManager.DecodeToken(AccKey.SerialNumber, token)
            TokenLicense = tokenData("license")
            If AccKey.LicenseIsValid(TokenLicense) Then Return True
            TokenLicense = ""
          End If

          If DXSplashScreen.IsActive Then DXSplashScreen.SetState(Core.Resources.DownloadingLicense)
          Using client = New CloudClient("", SettingsHelper.B2BCloudBaseAddress)
            ' An empty token from the cloud means the key has no license yet, so its details are
            ' registered and the method reports the mismatch below.
            token = client.AS7X.GetAppLicenseToken(AccKey.SerialNumber)
            If String.IsNullOrWhiteSpace(token) Then
              Dim info = GetKeyInfoInner() & " " & AccKey.Curversion
              client.AS7X.RegisterKey(New QuataVik.Cloud.Client.AS7X.KeyRegistrationRequest With {
                                      .KeySerialNumber = AccKey.SerialNumber,
                                      .KeyInfo = info,
                                      .Application = SettingsHelper.SystemType,
                                      .Localization = SettingsHelper.Localization
                                      })
            End If
          End Using
          If String.IsNullOrWhiteSpace(token) Then
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            UI.MessageBox.Show(Core.Resources.ProgramVersionDoesNotMatchKey, Core.Resources.ErrorWord, MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
          Else
            tokenData = AppKeyTokensManager.DecodeToken(AccKey.SerialNumber, token)
            ' A downloaded token is stored before its license is checked, so the next start finds
            ' it locally even if this check fails.
            tokenManager.Store(AccKey.SerialNumber, token)
            TokenLicense = tokenData("license")
            If AccKey.LicenseIsValid(TokenLicense) Then Return True
            TokenLicense = ""
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            UI.MessageBox.Show(Core.Resources.ProgramVersionDoesNotMatchLicense, Core.Resources.ErrorWord, MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
          End If
        End Using
      Catch ex As Exception
        If DXSplashScreen.IsActive Then DXSplashScreen.Close()
        ErrorHandler(ex)
        ' After the window is closed, control falls through to the final Return False.
        Close()
      End Try
    End If
    Return False
  End Function

  ''' <summary>
  ''' Records the outcome of the key search under the current user's registry key, with the search
  ''' time. The serial is copied into mBOS.KeySerial, which stays empty in demo mode and when there
  ''' is no key.
  ''' </summary>
  Private Sub StoreKeyInfo()
    Dim reg As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(SettingsHelper.RegistryKey)
    If mBOS.DemoMode Then
      reg.SetValue("KeyVersion", "")
      reg.SetValue("KeySN", Core.Resources.DemoVersion)
      mBOS.KeySerial = String.Empty
    Else
      If AccKey Is Nothing Then
        reg.SetValue("KeyVersion", "")
        reg.SetValue("KeySN", Core.Resources.CantFindDongle)
        mBOS.KeySerial = String.Empty
      Else
        reg.SetValue("KeyVersion", AccKey.Curversion)
        reg.SetValue("KeySN", AccKey.SerialNumber)
        mBOS.KeySerial = AccKey.SerialNumber
      End If
    End If
    reg.SetValue("KeySearchTime", Date.Now.ToString("dd/MM/yyyy HH:mm:ss"))
    reg.Close()
  End Sub

  ''' <summary>
  ''' These overrides hand the base window this client's server, access manager, navigation
  ''' controller and program name.
  ''' </summary>
  Public Overrides Function BOS() As BusinessObjectsServerBase
    Return mBOS
  End Function

  Public Overrides Function UserAccessManager() As UserAccessManagerBase
    Return mUserAccessManager
  End Function

  Public Overrides Function NavigationBarsController() As NavigationBarsControllerBase
    Return mNavBarController
  End Function

  Public Overrides Function ApplicationName() As String
    Return CommonConst.ProgramName
  End Function

  Public Overrides Function CheckOperationAccess() As Boolean
    Return mBOS.UserAccess(SubSystemTypes.AccountantSS, NavigationBarCommands.AllDocumentsJournal, False)
  End Function

  Public Overrides ReadOnly Property AllowHomePanel As Boolean
    Get
      Return True
    End Get
  End Property
  Public Overrides Property HomePanel As DocumentPanel
    Get
      Return mHomePanel
    End Get
    Set(ByVal value As DocumentPanel)
      mHomePanel = value
    End Set
  End Property

  ''' <summary>
  ''' Returns a new print object per call, built for the given document type.
  ''' </summary>
  Public Overrides Function DocumentPrint(ByVal DocType As Byte) As UI.IDocumentPrint
    Return New DocPrint(DocType)
  End Function

  ''' <summary>
  ''' Stored in the Main module rather than on the window, so every caller sees the same current
  ''' panel.
  ''' </summary>
  Public Overrides Property CurrentViewPanel As DataViewPanel
    Get
      Return Main.CurrentViewPanel
    End Get
    Set(ByVal value As DataViewPanel)
      Main.CurrentViewPanel = value
    End Set
  End Property

  ''' <summary>
  ''' Maps a data view group name to a new view instance; names unknown to the metadata throw before
  ''' the Select is reached. Several names share a view class and differ only in constructor flags:
  ''' ENTRIESPART and Entries both build a TransactionsJournalDataView that differs only in its
  ''' first argument.
  ''' </summary>
  Public Overrides Function DataView(ByVal name As String, ByVal defaultDataViewDefinition As Boolean) As UI.IDataView
    Dim dw As UI.IDataView = Nothing
    If Not BOS.MetaDataInfo.DataViewGroups.ContainsKey(name) Then
      Throw New InvalidOperationException("DataView name '" & name & "' not supported.")
    End If

    Select Case name
      Case "Partners"
        dw = New WPFClient.Directories.PartnersWithLogDataView(False)
      Case "Products"
        dw = New WPFClient.Directories.MaterialsWithPricesDataView(True, True)
      Case "Services"
        dw = New WPFClient.Directories.ServicesWithPricesDataView(True)
      Case "Accounts"
        dw = New WPFClient.Directories.ChartOfAccountsDataView(False, False)
      Case "Employees"
        dw = New WPFClient.Directories.EmployeesWithLogDataView(True)

      Case "ProductsRems"
        dw = New WPFClient.Reports.MTAvailabilityDataView
      Case "ProductsOperations"
        dw = New WPFClient.Reports.MTOperationsJournalDataView
      Case "ProductsTurnOvers"
        dw = New WPFClient.Reports.MTTurnOversDataView
      Case "PartnersRemains"
        dw = New WPFClient.Reports.PartnersRemainsDataView
      Case "PartnersTurnOvers"
        dw = New WPFClient.Reports.PartnersTurnOverDataView
      Case "ENTRIESPART"
        dw = New WPFClient.Reports.TransactionsJournalDataView(True, False, True, True, Nothing)
      Case "ReceivedServices"
        dw = New WPFClient.Reports.ReceivedServicesJournalDataView
      Case "SalesJournal"
        dw = New WPFClient.Reports.SalesJournalDataView()
      Case "AccountsRemains"
        dw = New WPFClient.Reports.SyntheticAccountsRemainsDataView
      Case "AccountsTurnOver"
        dw = New WPFClient.Reports.SyntheticAccountsTurnoversDataView
      Case "Entries"
        dw = New WPFClient.Reports.TransactionsJournalDataView(False, False, True, True, Nothing)
      Case "EmployeesOperations"
        dw = New WPFClient.Reports.WEmplListOperDataView
      Case "EmployeeListReport"
        dw = New WPFClient.Reports.WRepEmplListDataView
      Case "EmployeesEntries"
        dw = New WPFClient.Reports.WEditEntriesDataView
      Case "DocumentsJournal"
        dw = New WPFClient.Reports.DocumentsJournalDataView("ALLDOCUMENT", "", , False)
      Case "FaCardReport"
        dw = New WPFClient.Reports.FACardReportDataView(True)
      Case "PartnersList"
        dw = New WPFClient.Directories.PartnersDataView(WPFClient.Directories.ShowPartnersModeType.CodeCaption)
      Case "ProductsList"
        dw = New WPFClient.Directories.MaterialsDataView
      Case "ServicesList"
        dw = New WPFClient.Directories.ServicesDataView
      Case "AccountsList"
        dw = New WPFClient.Directories.ChartOfAccountsListDataView
      Case "EmployeesList"
        dw = New WPFClient.Directories.EmployeesDataView(True, "", True)
    End Select
    ' The default view definition is applied only on request, after the view is built.
    If defaultDataViewDefinition Then
      dw.ApplyDefaultDataViewDefinition()
    End If
    Return dw
  End Function

  Public Overrides Function getDocumentDescription(ByVal ExceptionDocISN As Guid) As String
    Return mBOS.CS.GetDocumentDescription(ExceptionDocISN, DocumentDescriptionMode.TypeDateNum)
  End Function

  Public Overrides Function LoadDocument(ByVal docISN As Guid) As QuataVik.Core.PersistableObject
    Return mBOS.CS.LoadDocument(docISN, False)
  End Function
  ''' <summary>
  ''' With a database name, the title joins that name, the program name and the application version;
  ''' without one, only the program name shows.
  ''' </summary>
  Public Overrides Sub setTitle(Optional ByVal dbName As String = "")
    If String.IsNullOrWhiteSpace(dbName) Then
      Title = CommonConst.ProgramName
    Else
      Title = dbName + " - " + CommonConst.ProgramName + " " + SettingsHelper.AppVesion
    End If
  End Sub

  Public Overrides Sub ShowDocument(ByVal docISN As Guid, Optional ByVal DocType As Byte = 0, Optional ByVal IsReadOnly As Boolean = False, Optional ByVal forCreateCopy As Boolean = False, Optional ByVal dvpId As Integer = -1)
    modDocumentWindow.ShowDocument(docISN, DocType, IsReadOnly, forCreateCopy, dvpId)
  End Sub
  Public Overrides Sub ShowHelp(HelpID As String)
    WPFClient.HelpProvider.Show(HelpID)
  End Sub
  ''' <summary>
  ''' Shows the options dialog under a wait cursor, after the connection and any active transaction
  ''' are checked. On OK it refreshes the work period and tells the user which changes need a
  ''' restart.
  ''' </summary>
  Public Overrides Sub ShowOptionsWindow(Optional ShowCompany As Boolean = False)
    Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait
    Try
      UI.Settings.CheckConnectionState()
      BOS().CheckActiveTrans()
      Dim OptionsWindow = New OptionsWindow
      If ShowCompany Then OptionsWindow.MenuItemComp.IsSelected = True

      OptionsWindow.ShowDialog()
      If OptionsWindow.DialogResult Then
        RefreshWorkPeriodStatusBar()
        If OptionsWindow.FontOrThemeChanged Then UI.MessageBox.Show(Core.Resources.OptionsChgInfo, Core.Resources.Options, MessageBoxButton.OK, MessageBoxImage.Information)
        If OptionsWindow.LanguageChanged Then UI.MessageBox.Show(Core.Resources.LangChgInfo, Core.Resources.Options, MessageBoxButton.OK, MessageBoxImage.Information)
        If OptionsWindow.UseHRSystemChangedToChecked Then UI.MessageBox.Show(BusinessObjects.Resources.Resources.UseHRSystemRequiresRestart, Core.Resources.Options, MessageBoxButton.OK, MessageBoxImage.Information)
      End If
    Catch ex As Exception
      ErrorHandler(ex)
    End Try
  End Sub
  ''' <summary>
  ''' Replaces the spreadsheet's custom functions with this application's set; clearing first means
  ''' repeated calls do not add duplicates.
  ''' </summary>
  Public Overrides Sub InitSpreadsheetFunctions(ByVal customFunctionCollection As DevExpress.Spreadsheet.Functions.CustomFunctionCollection)
    Dim customFunctions As ICollection(Of DevExpress.Spreadsheet.Functions.ICustomFunction) = customFunctionCollection
    customFunctions.Clear()
    customFunctions.Add(New SpreadSheetFunctions.RemDb)
    customFunctions.Add(New SpreadSheetFunctions.RemDbAn1)
    customFunctions.Add(New SpreadSheetFunctions.RemDbAn2)
    customFunctions.Add(New SpreadSheetFunctions.RemCr)
    customFunctions.Add(New SpreadSheetFunctions.RemCrAn1)
    customFunctions.Add(New SpreadSheetFunctions.RemCrAn2)
    customFunctions.Add(New SpreadSheetFunctions.RemDbS)
    customFunctions.Add(New SpreadSheetFunctions.RemCrS)
    customFunctions.Add(New SpreadSheetFunctions.F)
    customFunctions.Add(New SpreadSheetFunctions.CurRemDb)
    customFunctions.Add(New SpreadSheetFunctions.CurRemDbAn1)
    customFunctions.Add(New SpreadSheetFunctions.CurRemDbAn2)
    customFunctions.Add(New SpreadSheetFunctions.CurRemCr)
    customFunctions.Add(New SpreadSheetFunctions.CurRemCrAn1)
    customFunctions.Add(New SpreadSheetFunctions.CurRemCrAn2)
    customFunctions.Add(New SpreadSheetFunctions.TurnDb)
    customFunctions.Add(New SpreadSheetFunctions.TurnCr)
    customFunctions.Add(New SpreadSheetFunctions.TurnDbCr)
    customFunctions.Add(New SpreadSheetFunctions.CurTurnCr)
    customFunctions.Add(New SpreadSheetFunctions.CurTurnDb)
    customFunctions.Add(New SpreadSheetFunctions.StartDate)
    customFunctions.Add(New SpreadSheetFunctions.EndDate)
    customFunctions.Add(New SpreadSheetFunctions.CurrentDate)
  End Sub

  ''' <summary>
  ''' Returns True when some other active window is an Options window, so shortcut handlers do
  ''' nothing while options are open. Errors while listing windows are logged under the caller's
  ''' name and also return True, so shortcuts are skipped whenever the check cannot be made.
  ''' </summary>
  Public Overrides Function IsActiveWindowOptionsWindow(ByVal CallingSubName As String) As Boolean
    Try
      For Each wnd As Window In Application.Current.Windows
        If Not (wnd Is Me) Then
          If wnd.IsActive Then
            If TypeOf wnd Is OptionsWindow Then Return True
          End If
        End If
      Next
    Catch ex As Exception
      UI.Settings.GibraltarLogWarning("IsActiveWindowOptionsWindow: " & CallingSubName, ex.Message)
      Return True
    End Try
    Return False
  End Function

  ''' <summary>
  ''' Adds the keyboard shortcuts after the base setup: Ctrl+T, Ctrl+B, Ctrl+Shift+B, Ctrl+L,
  ''' Ctrl+Shift+L, Ctrl+W, F12, Ctrl+J and Ctrl+Shift+M. Each binding goes to this window and, as a
  ''' class binding for Window, to all windows, so the shortcuts also work while another window has
  ''' focus.
  ''' </summary>
  Public Overrides Sub MainWindowLoaded()
    MyBase.MainWindowLoaded()
    Dim newRoutedCmd As RoutedCommand = New RoutedCommand()
    newRoutedCmd.InputGestures.Add(New KeyGesture(Key.T, ModifierKeys.Control))
    Dim commandBinding As CommandBinding

    commandBinding = New CommandBinding(newRoutedCmd, AddressOf ShowTAccount)
    CommandBindings.Add(commandBinding)
    CommandManager.RegisterClassCommandBinding(GetType(Window), commandBinding)

    newRoutedCmd = New RoutedCommand()
    newRoutedCmd.InputGestures.Add(New KeyGesture(Key.B, ModifierKeys.Control))
    commandBinding = New CommandBinding(newRoutedCmd, AddressOf ShowPartnerTAccount)
    CommandBindings.Add(commandBinding)
    CommandManager.RegisterClassCommandBinding(GetType(Window), commandBinding)

    newRoutedCmd = New RoutedCommand()
    newRoutedCmd.InputGestures.Add(New KeyGesture(Key.B, ModifierKeys.Control Or ModifierKeys.Shift))
    commandBinding = New CommandBinding(newRoutedCmd, AddressOf ShowPartnersDataView)
    CommandBindings.Add(commandBinding)
    CommandManager.RegisterClassCommandBinding(GetType(Window), commandBinding)

    newRoutedCmd = New RoutedCommand()
    newRoutedCmd.InputGestures.Add(New KeyGesture(Key.L, ModifierKeys.Control))
    commandBinding = New CommandBinding(newRoutedCmd, AddressOf ShowMaterialTAccount)
    CommandBindings.Add(commandBinding)
    CommandManager.RegisterClassCommandBinding(GetType(Window), commandBinding)

    newRoutedCmd = New RoutedCommand()
    newRoutedCmd.InputGestures.Add(New KeyGesture(Key.L, ModifierKeys.Control Or ModifierKeys.Shift))
    commandBinding = New CommandBinding(newRoutedCmd, AddressOf ShowMaterialsDataView)
    CommandBindings.Add(commandBinding)
    CommandManager.RegisterClassCommandBinding(GetType(Window), commandBinding)

    newRoutedCmd = New RoutedCommand()
    newRoutedCmd.InputGestures.Add(New KeyGesture(Key.W, ModifierKeys.Control))
    commandBinding = New CommandBinding(newRoutedCmd, AddressOf ShowWGCalcDate)
    CommandBindings.Add(commandBinding)
    CommandManager.RegisterClassCommandBinding(GetType(Window), commandBinding)

    newRoutedCmd = New RoutedCommand()
    newRoutedCmd.InputGestures.Add(New KeyGesture(Key.F12, ModifierKeys.None))
    commandBinding = New CommandBinding(newRoutedCmd, AddressOf ShowMTInvoiceRetailWindow)
    CommandBindings.Add(commandBinding)
    CommandManager.RegisterClassCommandBinding(GetType(Window), commandBinding)

    newRoutedCmd = New RoutedCommand()
    newRoutedCmd.InputGestures.Add(New KeyGesture(Key.J, ModifierKeys.Control))
    commandBinding = New CommandBinding(newRoutedCmd, AddressOf ShowDocumentsJournal)
    CommandBindings.Add(commandBinding)
    CommandManager.RegisterClassCommandBinding(GetType(Window), commandBinding)

    newRoutedCmd = New RoutedCommand()
    newRoutedCmd.InputGestures.Add(New KeyGesture(Key.M, ModifierKeys.Control Or ModifierKeys.Shift))
    commandBinding = New CommandBinding(newRoutedCmd, AddressOf ShowMemOrderWindow)
    CommandBindings.Add(commandBinding)
    CommandManager.RegisterClassCommandBinding(GetType(Window), commandBinding)
  End Sub

  ''' <summary>
  ''' The update button is linked into the ribbon header only while the header has no links, so
  ''' repeated calls add it once.
  ''' </summary>
  Public Overrides Sub SetBarsStates(Optional ByVal sender As Object = Nothing)
    MyBase.SetBarsStates(sender)
    If UpdateAvailable AndAlso Ribbon.PageHeaderItemLinks.Count = 0 Then Ribbon.PageHeaderItemLinks.Add(BarButtonUpdateAvailable.CreateLink)
  End Sub

  ''' <summary>
  ''' Restores the home panel when it has no parent, that is after it was removed. A module code
  ''' saved in its Tag at logout or close is opened first if the user may access that subsystem. The
  ''' Tag is then cleared so the jump happens once, and the panel goes to index 0 to be the first
  ''' tab.
  ''' </summary>
  Public Overrides Sub ShowHomePanel()
    If Not IsNothing(mHomePanel) AndAlso IsNothing(mHomePanel.Parent) Then
      If Not IsNothing(mHomePanel.Tag) Then
        Dim win = TryCast(TryCast(TryCast(mHomePanel, BaseLayoutItem), DevExpress.Xpf.Docking.ContentItem).Content, MainNavigationWindow)
        If Not IsNothing(win) AndAlso mBOS.CS.CanAccessDB(win.GetSubSystemByKey(mHomePanel.Tag.ToString())) Then
          win.NavigateToCommandByKey(mHomePanel.Tag.ToString())
        End If
        mHomePanel.Tag = Nothing
      End If
      DocGroupPanels.Insert(0, mHomePanel)
    End If
    mHomePanel.Visibility = Visibility.Visible
    mHomePanel.IsActive = True
  End Sub

  Private Sub BarButtonAbout_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonAbout.ItemClick
    Try
      Dim About As About = New About()
      About.ShowDialog()
    Catch ex As Exception
      ErrorHandler(ex)
    End Try
  End Sub

  Private Sub BarButtonHelp_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonHelp.ItemClick
    Try
      HelpProvider.Show()
    Catch ex As Exception
      ErrorHandler(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Opens a knowledge base page in the default browser; the Georgia localization has its own page.
  ''' </summary>
  Private Sub BarButtonKB_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonKB.ItemClick
    Try
      If SettingsHelper.Localization = Localizations.Georgia Then
        System.Diagnostics.Process.Start("http://help.ge-partner.example/accountant/index.html?kbarticles.htm")
      Else
        System.Diagnostics.Process.Start("http://support.vendor.example/knowledgeBase/BrowseKnowledgeBase.aspx?subjectid=1cd7994d-811b-e311-a603-00155d640a02")
      End If
    Catch ex As Exception
      ErrorHandler(ex)
    End Try
  End Sub

  ''' <summary>
  ''' The video channel also depends on the localization; the button is hidden in the constructor.
  ''' </summary>
  Private Sub BarButtonYouTube_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonYouTube.ItemClick
    Try
      If SettingsHelper.Localization = Localizations.Georgia Then
        System.Diagnostics.Process.Start("http://www.youtube.com/ExamplePartnerChannel")
      Else
        System.Diagnostics.Process.Start("https://www.youtube.com/playlist?list=PLAYLIST_ID_PLACEHOLDER")
      End If
    Catch ex As Exception
      ErrorHandler(ex)
    End Try
  End Sub

  Private Sub BarButtonWebDownload_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonWebDownload.ItemClick
    Try
      System.Diagnostics.Process.Start("http://support.vendor.example/knowledgeBase/ViewKBArticle.aspx?kbarticleid=36beca6a-d742-e311-bd19-00155d640a02")
    Catch ex As Exception
      ErrorHandler(ex)
    End Try
  End Sub

  ''' <summary>
  ''' The website address depends on the localization; the button's large glyph comes from the app
  ''' icon set in the constructor.
  ''' </summary>
  Private Sub BarButtonWebSite_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonWebSite.ItemClick
    Try
      If SettingsHelper.Localization = Localizations.Georgia Then
        System.Diagnostics.Process.Start("http://www.ge-partner.example")
      Else
        System.Diagnostics.Process.Start("http://www.vendor.example")
      End If
    Catch ex As Exception
      ErrorHandler(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Starts the remote support program from the current working directory; a missing file raises an
  ''' ASException whose message ErrorHandler shows.
  ''' </summary>
  Private Sub BarButtonOnlineSupport_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonOnlineSupport.ItemClick
    Try
      Dim fileName As String = System.Environment.CurrentDirectory & System.IO.Path.DirectorySeparatorChar & "ASRemoteSupport.exe"
      If Not File.Exists(fileName) Then Throw New ASException(Core.Resources.TeamViewerNotInstalled)
      Process.Start(fileName)
    Catch ex As Exception
      ErrorHandler(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Live chat opens only outside the Georgia localization; the app version and, when a key exists,
  ''' its serial are packed URL-encoded into a single params value.
  ''' </summary>
  Private Sub BarButtonLiveChat_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonLiveChat.ItemClick
    Try
      If SettingsHelper.Localization <> Localizations.Georgia Then
        Dim url = New System.Text.StringBuilder("https://secure.livechatinc.com/licence/LIVECHAT_LICENCE_ID/v2/open_chat.cgi?groups=0")
        url.Append("&params=App%3DAccountant%20")
        url.Append(SettingsHelper.AppVesion)
        If AccKey IsNot Nothing Then
          url.Append("%26Key%3D")
          url.Append(AccKey.SerialNumber)
        End If
        Process.Start(url.ToString)
      End If
    Catch ex As Exception
      ErrorHandler(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Uses the last stored update response, if any, through the same routing as the history item for
  ''' an outdated system.
  ''' </summary>
  Private Sub BarButtonUpdateAvailable_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BarButtonUpdateAvailable.ItemClick
    TryUpdateSystemWithOldMethodSupport()
  End Sub

  ''' <summary>
  ''' Builds the update request from key and database info and asks the server. A response marked as
  ''' not from the old updater goes straight to the update window; other responses go to
  ''' UpdateAvailableClick with the server message. With no response, the server's message is shown,
  ''' or a not-found notice when it is blank. The shared request is reset afterwards, even after an
  ''' error.
  ''' </summary>
  Private Sub BarButtonCheckForUpdate_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonCheckForUpdate.ItemClick
    Try
      GetApplicationUpdateRequestInner()
      Dim AppUpdateRequest = SettingsHelper.GetApplicationUpdateRequest
      Dim message As String = ""
      appUpdateResponse = BOS.CSBase.GetApplicationUpdateResponse(AppUpdateRequest, message)
      If appUpdateResponse IsNot Nothing Then
        If appUpdateResponse.IsOldUpdater.HasValue AndAlso Not appUpdateResponse.IsOldUpdater.Value Then
          TryUpdateSystem(AppUpdateRequest)
          Exit Try
        End If
        UpdateAvailable = appUpdateResponse.isAvailalble

        UpdateAvailableClick(appUpdateResponse.Message, UpdateAvailable, appUpdateResponse.forcedKeyUpdate)
      ElseIf String.IsNullOrWhiteSpace(message) Then
        UI.MessageBox.Show(Core.Resources.NoUpdatesAreFound, Core.Resources.CheckForUpdates)
      Else
        UI.MessageBox.Show(message, Core.Resources.CheckForUpdates)
      End If
    Catch ex As Exception
      ErrorHandler(ex)
    End Try
    SettingsHelper.ResetApplicationUpdateRequest()
  End Sub

  ''' <summary>
  ''' Without a stored response, it falls back to the install question, with an update assumed
  ''' available and no forced key update.
  ''' </summary>
  Private Sub TryUpdateSystemWithOldMethodSupport()
    Try
      Dim message As String = Core.Resources.InstallUpdateQ
      Dim isAvailalble As Boolean = True
      Dim forcedKeyUpdate As Boolean = False
      If appUpdateResponse IsNot Nothing Then
        If appUpdateResponse.IsOldUpdater.HasValue AndAlso Not appUpdateResponse.IsOldUpdater.Value Then
          TryUpdateSystem(Nothing)
          Return
        End If
        message = appUpdateResponse.Message
        isAvailalble = appUpdateResponse.isAvailalble
        forcedKeyUpdate = appUpdateResponse.forcedKeyUpdate
      End If

      UpdateAvailableClick(message, isAvailalble, forcedKeyUpdate)
    Catch ex As Exception
      ErrorHandler(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Builds a request when none is passed and shows the update window, with a wait cursor only
  ''' while it is built. On confirmation, the session logs out before the update controller applies
  ''' the update with the application path, and then the window closes.
  ''' </summary>
  Private Sub TryUpdateSystem(AppUpdateRequest As QuataVik.Cloud.Client.AS7X.UpdateRequest)
    Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait
    If AppUpdateRequest Is Nothing Then
      GetApplicationUpdateRequestInner()
      AppUpdateRequest = SettingsHelper.GetApplicationUpdateRequest
    End If
    SettingsHelper.ResetApplicationUpdateRequest()
    Dim UpdateWindow = New UI.AppUpdateWindow(AppUpdateRequest)
    Mouse.OverrideCursor = Nothing
    If UpdateWindow.ShowDialog <> False Then
      If BOS.IsLoggedIn Then BOS.Logout()

      Dim options As ApplyUpdateOptions = CType(4, ApplyUpdateOptions)
      UpdateWindow.Controller.ApplyUpdate(options, New Dictionary(Of String, String) From {{"AppPath", AppDomain.CurrentDomain.BaseDirectory}})
      Me.Close()
    End If
  End Sub

  ''' <summary>
  ''' After the first midnight tick the interval becomes one day, so later prompts come around each
  ''' midnight.
  ''' </summary>
  Private Sub TimerChangeCurDateEventHandler(ByVal sender As Object, ByVal e As EventArgs)
    ConfirmCurDateChange()
    TimerChangeCurrentDate.Interval = New TimeSpan(1, 0, 0, 0, 0)
  End Sub

  ''' <summary>
  ''' Only Yes moves the working date to today and resets the range to the month start, as in the
  ''' constructor; No keeps the old dates.
  ''' </summary>
  Private Sub ConfirmCurDateChange()
    If UI.MessageBox.Show(Core.Resources.ConfirmCurDateChange, "", MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) = MessageBoxResult.Yes Then
      CurrentDate = Date.Today
      DateBegin = DateSerial(CurrentDate.Year, CurrentDate.Month, 1)
      DateEnd = CurrentDate
    End If
  End Sub
  ''' <summary>
  ''' Pings the key with the timer paused, so a modal prompt cannot pile up more ticks. Five failed
  ''' pings in a row bring a retry prompt: Retry releases the key and keeps recreating it until one
  ''' is found or the user cancels. Cancelling marks the key lost, and the next tick, two minutes
  ''' later, logs out and closes.
  ''' </summary>
  Private Sub TimerEventHandler(ByVal sender As Object, ByVal e As EventArgs)
    Try
      TimerPing.IsEnabled = False
      If mblnCloseOnNextTimer = True Then
        LogOut()
        Close()
        Exit Sub
      End If
      If Not AccKey.Ping Then
        mPingRetries += Int16.Parse("1")
        ' Example: failures on four ticks only count up; the fifth resets the counter and shows
        ' the prompt.
        If mPingRetries = KeyPingRetryCount Then
          mPingRetries = Int16.Parse("0")
          If MsgBox(Core.Resources.CantFindDongle, MsgBoxStyle.Exclamation + MsgBoxStyle.RetryCancel, Core.Resources.ErrorWord) = MsgBoxResult.Retry Then
            AccKey.ReleaseUnit()
            AccKey = Nothing
            ' Constructor failures are swallowed so the loop can ask again; it stops as soon as a
            ' key object is created.
            Do
              Try
                AccKey = New AccountantKey.AccountantKey
              Catch ex As Exception
              End Try
            Loop While AccKey Is Nothing AndAlso MsgBox(Core.Resources.CantFindDongle, MsgBoxStyle.Exclamation + MsgBoxStyle.RetryCancel, Core.Resources.ErrorWord) = MsgBoxResult.Retry
            If AccKey Is Nothing Then

              mblnCloseOnNextTimer = True
            End If

          Else
            mblnCloseOnNextTimer = True
          End If
          If mblnCloseOnNextTimer = True Then
            UI.MessageBox.Show(Core.Resources.KeyWasLost, Core.Resources.ErrorWord, MessageBoxButton.OK, MessageBoxImage.Information)
          End If
        End If

      Else
        mPingRetries = Int16.Parse("0")
      End If
      TimerPing.IsEnabled = True
    Catch ex As Exception
      ErrorHandler(ex)
    End Try
  End Sub

  ''' <summary>
  ''' F12 opens a new retail invoice. If the active panel is a data view of ECRCHECKDOCS, its id is
  ''' passed to ShowDocument; any other active panel, or none, leaves the id at -1.
  ''' </summary>
  Private Sub ShowMTInvoiceRetailWindow(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
    ' SyncVar blocks a second shortcut while one is still opening; it is set only after the access
    ' check passes and is cleared on success and in the Catch.
    If SyncVar OrElse IsActiveWindowOptionsWindow("ShowMTInvoiceRetailWindow") OrElse Not BOS.IsLoggedIn Then Exit Sub
    Try
      UI.Settings.CheckConnectionState()
      BOS.CheckActiveTrans()
      If mBOS.UserAccess(SubSystemTypes.MaterialsSS, NavigationBarCommands.InvoiceRetail) Then
        SyncVar = True
        Dim dvpId As Integer = -1
        Dim PanelList As New List(Of BaseLayoutItem)
        ' Panels are gathered from the docked layout and from every floating group, so an active
        ' floating panel is found too.
        PopulatePanelsForClosing(LayoutManager.LayoutRoot, PanelList)
        For Each fgroup As FloatGroup In LayoutManager.FloatGroups
          PopulatePanelsForClosing(fgroup, PanelList)
        Next
        For i = 0 To PanelList.Count - 1
          If PanelList(i).IsActive Then
            Dim dvp As DataViewPanel = TryCast(PanelList(i), DataViewPanel)
            If IsNothing(dvp) OrElse dvp.IdvName <> "ECRCHECKDOCS" Then
              Exit For
            End If
            dvpId = dvp.Id
            Exit For
          End If
        Next
        ShowDocument(Guid.Empty, DocumentType.MTInvoiceRetailDoc, False, False, dvpId)
        SyncVar = False
      End If
    Catch ex As Exception
      SyncVar = False
      ErrorHandler(ex)
    End Try
  End Sub

  Private Sub ShowMemOrderWindow(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
    If Not SyncVar AndAlso Not IsActiveWindowOptionsWindow("ShowMemOrderWindow") AndAlso BOS().IsLoggedIn Then
      Try
        UI.Settings.CheckConnectionState()
        BOS.CheckActiveTrans()
        If mBOS.UserAccess(SubSystemTypes.AccountantSS, NavigationBarCommands.MemorialOrder) Then
          SyncVar = True
          ShowDocument(Guid.Empty, DocumentType.MemOrderDoc)
          SyncVar = False
        End If
      Catch ex As Exception
        SyncVar = False
        ErrorHandler(ex)
      End Try
    End If
  End Sub

  ''' <summary>
  ''' Ctrl+T; opening is gated by one UserAccess call, and AllowOperation comes from a second call
  ''' with False as third argument.
  ''' </summary>
  Private Sub ShowTAccount(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
    If Not SyncVar AndAlso Not IsActiveWindowOptionsWindow("ShowTAccount") AndAlso BOS().IsLoggedIn Then
      Try
        UI.Settings.CheckConnectionState()
        BOS.CheckActiveTrans()
        If mBOS.UserAccess(SubSystemTypes.AccountantSS, NavigationBarCommands.TAccount) Then
          SyncVar = True
          Dim tAccountViewer As Reports.TAccountReportViewer = New Reports.TAccountReportViewer()
          tAccountViewer.AllowOperation = mBOS.UserAccess(SubSystemTypes.AccountantSS, NavigationBarCommands.TAccount, False)
          tAccountViewer.Show(, True)
          SyncVar = False
        End If
      Catch ex As Exception
        SyncVar = False
        ErrorHandler(ex)
      End Try
    End If
  End Sub

  ''' <summary>
  ''' Ctrl+J; the name passed to IsActiveWindowOptionsWindow only appears in its warning log.
  ''' </summary>
  Private Sub ShowDocumentsJournal(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
    If Not SyncVar AndAlso Not IsActiveWindowOptionsWindow("Like4_1DocumentsJournal") AndAlso BOS().IsLoggedIn Then
      Try
        UI.Settings.CheckConnectionState()
        BOS.CheckActiveTrans()
        If mBOS.UserAccess(SubSystemTypes.AccountantSS, NavigationBarCommands.Like4_1DocumentsJournal) Then
          SyncVar = True
          Dim view = New Reports.DocumentsJournalDataView("DOCUMENT")
          view.AllowOperation = mBOS.UserAccess(SubSystemTypes.AccountantSS, NavigationBarCommands.Like4_1DocumentsJournal, False)
          view.Show()
          SyncVar = False
        End If
      Catch ex As Exception
        SyncVar = False
        ErrorHandler(ex)
      End Try
    End If
  End Sub

  ''' <summary>
  ''' Ctrl+B; the same viewer class as Ctrl+T, built with True and gated by partner T-account
  ''' access.
  ''' </summary>
  Private Sub ShowPartnerTAccount(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
    If Not SyncVar AndAlso Not IsActiveWindowOptionsWindow("ShowPartnerTAccount") AndAlso BOS().IsLoggedIn Then
      Try
        UI.Settings.CheckConnectionState()
        BOS.CheckActiveTrans()
        If mBOS.UserAccess(SubSystemTypes.AccountantSS, NavigationBarCommands.PartnerTAccount) Then
          SyncVar = True
          Dim tAccountViewer As Reports.TAccountReportViewer = New Reports.TAccountReportViewer(True)
          tAccountViewer.AllowOperation = mBOS.UserAccess(SubSystemTypes.AccountantSS, NavigationBarCommands.PartnerTAccount, False)
          tAccountViewer.Show(, True)
          SyncVar = False
        End If

      Catch ex As Exception
        SyncVar = False
        ErrorHandler(ex)
      End Try
    End If
  End Sub

  ''' <summary>
  ''' Ctrl+Shift+B opens the same partners view as the Partners data view name.
  ''' </summary>
  Private Sub ShowPartnersDataView(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
    If Not SyncVar AndAlso Not IsActiveWindowOptionsWindow("ShowPartnersDataView") AndAlso BOS().IsLoggedIn Then
      Try
        UI.Settings.CheckConnectionState()
        BOS.CheckActiveTrans()
        If mBOS.UserAccess(SubSystemTypes.AccountantSS, NavigationBarCommands.Partners) Then
          SyncVar = True
          Dim view = New WPFClient.Directories.PartnersWithLogDataView(False)
          view.AllowOperation = mBOS.UserAccess(SubSystemTypes.AccountantSS, NavigationBarCommands.Partners, False)
          view.Show(, True)
          SyncVar = False
        End If
      Catch ex As Exception
        SyncVar = False
        ErrorHandler(ex)
      End Try
    End If
  End Sub

  ''' <summary>
  ''' Ctrl+L; checked against the materials subsystem, not the accountant one.
  ''' </summary>
  Private Sub ShowMaterialTAccount(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
    If Not SyncVar AndAlso Not IsActiveWindowOptionsWindow("ShowMaterialTAccount") AndAlso BOS().IsLoggedIn Then
      Try
        UI.Settings.CheckConnectionState()
        BOS.CheckActiveTrans()
        If mBOS.UserAccess(SubSystemTypes.MaterialsSS, NavigationBarCommands.MTTAccount) Then
          SyncVar = True
          Dim MTAccountViewer As Reports.MTTAccountReportViewer = New Reports.MTTAccountReportViewer(False)
          MTAccountViewer.AllowOperation = mBOS.UserAccess(SubSystemTypes.MaterialsSS, NavigationBarCommands.MTTAccount, False)
          MTAccountViewer.Show(, True)
          SyncVar = False
        End If

      Catch ex As Exception
        SyncVar = False
        ErrorHandler(ex)
      End Try
    End If
  End Sub

  ''' <summary>
  ''' Ctrl+Shift+L opens the same view, with the same flags, as the Products data view name.
  ''' </summary>
  Private Sub ShowMaterialsDataView(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
    If Not SyncVar AndAlso Not IsActiveWindowOptionsWindow("ShowMaterialsDataView") AndAlso BOS().IsLoggedIn Then
      Try
        UI.Settings.CheckConnectionState()
        BOS.CheckActiveTrans()
        If mBOS.UserAccess(SubSystemTypes.MaterialsSS, NavigationBarCommands.Materials) Then
          SyncVar = True
          Dim view = New WPFClient.Directories.MaterialsWithPricesDataView(True, True)
          view.AllowOperation = mBOS.UserAccess(SubSystemTypes.MaterialsSS, NavigationBarCommands.Materials, False)
          view.Show(, True)
          SyncVar = False
        End If
      Catch ex As Exception
        SyncVar = False
        ErrorHandler(ex)
      End Try
    End If
  End Sub

  ''' <summary>
  ''' Ctrl+W; the wages date dialog is gated by the salary subsystem.
  ''' </summary>
  Private Sub ShowWGCalcDate(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
    If SyncVar OrElse IsActiveWindowOptionsWindow("ShowWGCalcDate") OrElse Not BOS().IsLoggedIn Then Exit Sub
    Try
      UI.Settings.CheckConnectionState()
      BOS.CheckActiveTrans()
      If mBOS.UserAccess(SubSystemTypes.SalarySS, NavigationBarCommands.WG_CalcDate) Then
        SyncVar = True
        Dim WGCalcDate = New WGCalcDate
        WGCalcDate.ShowWGCalcDate()
        SyncVar = False
      End If
    Catch ex As Exception
      SyncVar = False
      ErrorHandler(ex)
    End Try
  End Sub

  ''' <summary>
  ''' A click on the status bar opens the wages date dialog without the shortcut guards, then
  ''' refreshes the status bar so a changed date shows at once.
  ''' </summary>
  Private Sub ShowWagesCalcDate(sender As Object, e As ItemClickEventArgs)
    Dim WGCalcDate = New WGCalcDate
    WGCalcDate.ShowWGCalcDate()
    RefreshWorkPeriodStatusBar()
  End Sub

  ''' <summary>
  ''' Shows the login dialog; a cancelled login only refreshes the bars. Outside emergency mode it
  ''' logs the login and compares versions: an older database is backed up, upgraded in exclusive
  ''' mode and flagged for the post-upgrade dialog, while a newer one logs out and throws. It then
  ''' builds access rights, navigation and favorites, may run the auto backup, counts logins, and
  ''' starts update info and the notifications timer.
  ''' </summary>
  Public Overrides Sub LogIn()
    Dim blnCheckDocumentsData As Boolean = False
    Dim LoginWindow As LoginWindow = New LoginWindow
    LoginWindow.ShowDialog()
    If Not LoginWindow.DialogResult.GetValueOrDefault() Then
      SetBarsStates()
      Exit Sub
    Else
      ' Emergency mode skips every step that reads company parameters or writes to the database
      ' log.
      If Not BOS.EmergencyMode Then RefreshWorkPeriodStatusBar()
    End If
    BOS.ClearApplicationToken()
    If Not BOS().EmergencyMode Then
      BOS.CSBase.WriteToDbLog(GetKey(), Core.Resources.Login, ProcessId)
      Dim taxCode As String = mBOS.Params.TaxCode.Trim
      Dim crnt_version As Integer = BOS.CoreParams.DBVersion
      If crnt_version < DBManagement.DBManager.DBVersion Then
        Dim Backup As New BackupRestoreProcess(BOS, BOS.SqlServer, BOS.DatabaseName, BOS.CSBase.GetBackupDirectory(BOS.SqlServer))
        Dim now = Date.Now
        ' The backup name joins the database name with the formatted date and time of this backup.
        Dim backupName = BOS.DatabaseName + " " + now.FormatYYYYMMDD + " " + now.FormatHHMMSS
        Mouse.OverrideCursor = Cursors.Wait
        Backup.BackupProcess(backupName, String.Format(BusinessObjects.Resources.Resources.VersionChangeToX, DBManagement.DBManager.DBVersion), now)
        Mouse.OverrideCursor = Nothing

        ' Exclusive mode covers the upgrade dialog and is switched off only after a successful
        ' upgrade.
        mBOS.CSBase.SetDatabaseExclusiveModeOn()
        UI.Settings.GibraltarLogInformation($"Database upgrade started ( {BOS.DatabaseName} from {crnt_version.ToString}, TIN - {taxCode})",
                                            $"Upgrade database {BOS.DatabaseName} from {crnt_version.ToString} version (TIN - {taxCode})")

        Dim UpgradeProgressWindow As UI.UpgradeProgressWindow = New UI.UpgradeProgressWindow(Me)
        If UpgradeProgressWindow.ShowDialog = False Then
          UI.Settings.GibraltarLogInformation("Database upgrade failed")
          LogOut()
          Return
        Else
          UI.Settings.GibraltarLogInformation("Database upgrade successed")
        End If

        mBOS.CSBase.SetDatabaseExclusiveModeOff()

        ' Databases that were below version 6109 before this upgrade get a warning logged when the
        ' count of problematic FA documents is above zero.
        If crnt_version < 6109 Then
          Dim docsCount = mBOS.CS.GetProblematicFADocsCount
          If docsCount > 0 Then UI.Settings.GibraltarLogWarning($"Problematic FA documents count (Database - {BOS.DatabaseName}, TIN - {taxCode})", $"Documents count - {docsCount.ToString}, Database - {BOS.DatabaseName}, TIN - {taxCode}")
        End If
        ' Marks that this login upgraded the database, which later shows the thank-you variant of
        ' the contact dialog instead of the demo one.
        blnCheckDocumentsData = True
      ElseIf crnt_version > DBManagement.DBManager.DBVersion Then
        LogOut()
        Throw New ASException(String.Format(Core.Resources.ExeVersOlderThenDBVers, DBManagement.DBManager.DBVersion, crnt_version))
      End If
    End If
    mUserAccessManager = New UserAccessManager(mBOS)
    If Not BOS.IsAdmin Then
      mBOS.FillUserAccessDictionary(mUserAccessManager)
    End If

    ' Each login puts a new navigation window into the home panel, replacing the one from the
    ' previous session.
    CType(mHomePanel, ContentItem).Content = New MainNavigationWindow()

    SetPanelsState()
    ' Errors loading the favorite ribbon are ignored, but the page is enabled either way.
    Try
      LoadFavoriteRibbon()
    Catch
    Finally
      RibbonPageFavorites.IsEnabled = True
    End Try
    Dim DoInitialAutoBackup As Boolean = False
    Try
      If Not BOS.EmergencyMode Then
        ' The auto backup runs when the AutoBackUp parameter is on; its errors and those of
        ' SetBarsStates are swallowed.
        If BOS.CoreParams.AutoBackUp AndAlso Not DoInitialAutoBackup Then
          AutoBackup()
        End If
      End If
      SetBarsStates()

    Catch
    End Try

    ' Selects the first command of the active navigator group; navigator nodes load only outside
    ' emergency mode, and their load errors are ignored.
    If Not NavigatorPanel.NavPanel Is Nothing Then
      LayoutManager.Activate(NavigatorPanel.NavPanel)
      CType(CType(NavigatorPanel.NavPanel.navBar.ActiveGroup.Content, TreeView).Items(0), NavigationBarCommand).IsSelected = True
      If Not BOS.EmergencyMode Then
        Try
          LoadNavigatorNodes()
        Catch
        End Try
      End If
    End If

    SetBarsStates()

    ' If the login counter cannot be read, it is reset to 1 so first-login handling applies.
    Dim LoginQty As Integer
    Try
      LoginQty = mBOS.Params.LoginQtyParam
    Catch ex As Exception
      mBOS.Params.LoginQtyParam = 1
      LoginQty = 1
    End Try

    If blnCheckDocumentsData Then
      Try
        Dim AC As New RallenoContact()
        AC.ShowOnlyFBThankYouWindow = blnCheckDocumentsData
        AC.ShowDialog()
      Catch
      End Try
    ElseIf mBOS.DemoMode Then
      ' In demo mode the contact dialog shows on logins 1, 20 and 50 and every hundredth: 300
      ' qualifies, 150 does not.
      If LoginQty = 1 OrElse LoginQty = 20 OrElse LoginQty = 50 OrElse (LoginQty Mod 100 = 0) Then
        Try
          Dim AC As New RallenoContact()
          AC.LoginQty = LoginQty
          AC.ShowDialog()
        Catch
        End Try
      End If
    End If

    ' The counter is incremented after every login, upgrade logins included.
    mBOS.Params.LoginQtyParam = LoginQty + 1

    If Not BOS.EmergencyMode Then
      Try
        ' Update request failures are only logged, so login still completes.
        GetApplicationUpdateRequestInner()
      Catch ex As Exception
        UI.Settings.GibraltarLogWarning($"GetApplicationUpdateRequest (Database - {mBOS.DatabaseName})", $"Exception - {ex.Message}")
      End Try

      ' Notifications start only outside emergency mode; the timer first fires 20 seconds after
      ' login and then every NotificationsCheckInterval seconds, so 300 gives five minutes.
      NotificationsProcessor = New NotificationsProcessor(mBOS.UserId, mBOS)
      NotificationsProcessor.LoadParams(mBOS.Connection)
      NotificationsTimer = New System.Threading.Timer(AddressOf NotificationsTimerEventHandler, Nothing, New TimeSpan(0, 0, 0, 20), New TimeSpan(0, 0, 0, NotificationsProcessor.NotificationsCheckInterval))

    End If
  End Sub

  ''' <summary>
  ''' Serial used in the login log entry; DEMO when no key object exists.
  ''' </summary>
  Protected Overrides Function GetKey() As String
    If Not IsNothing(AccKey) Then Return AccKey.SerialNumber
    Return "DEMO"
  End Function

  ''' <summary>
  ''' Fills the shared update request: the key serial (empty with no key or serial), then key info
  ''' from GetKeyInfoInner. With a key, its version, token license and public key follow, each after
  ''' a space, and a missing license leaves an empty slot between two spaces. Tax code and B2B actor
  ''' id are added only when logged in, before UI.Settings.AssignApplicationUpdateRequest is called.
  ''' </summary>
  Private Sub GetApplicationUpdateRequestInner()
    Dim AppUpdateRequest = SettingsHelper.GetApplicationUpdateRequest
    AppUpdateRequest.KeySerialNumber = If(IsNothing(AccKey) OrElse AccKey.SerialNumber Is Nothing, "", AccKey.SerialNumber)
    AppUpdateRequest.KeyInfo = GetKeyInfoInner()
    If AccKey IsNot Nothing Then
      AppUpdateRequest.KeyInfo += " " & AccKey.Curversion
      If Not String.IsNullOrWhiteSpace(TokenLicense) Then
        AppUpdateRequest.KeyInfo += " " & TokenLicense
      Else
        AppUpdateRequest.KeyInfo += " "
      End If
      AppUpdateRequest.KeyInfo += " " & AccKey.PublicKey
    End If

    If Not IsNothing(mBOS) AndAlso mBOS.IsLoggedIn Then
      AppUpdateRequest.DB.TaxCode = mBOS.Params.TaxCode
      AppUpdateRequest.DB.ActorId = mBOS.Params.B2BActorId
    Else
      AppUpdateRequest.DB.TaxCode = ""
    End If
    AppUpdateRequest = Nothing
    UI.Settings.AssignApplicationUpdateRequest()
  End Sub

  ''' <summary>
  ''' Asks for confirmation only while logged in, with a different message when other windows are
  ''' open; any answer but Yes cancels closing. The current module code is saved in the home panel
  ''' Tag before logout, and a logout error also cancels. Outside demo mode, pinging stops and the
  ''' key unit is released.
  ''' </summary>
  Private Sub MainWindow_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
    If DXSplashScreen.IsActive Then DXSplashScreen.Close()
    If Not IsNothing(BOS) AndAlso BOS.IsLoggedIn Then
      If CheckOpenWindows Then
        If UI.MessageBox.Show(Core.Resources.ConfirmCloseAndExit, Core.Resources.Logout, MessageBoxButton.YesNo) <> MessageBoxResult.Yes Then
          e.Cancel = True
          Exit Sub
        End If
      Else
        If UI.MessageBox.Show(Core.Resources.ConfirmExit, Core.Resources.Logout, MessageBoxButton.YesNo) <> MessageBoxResult.Yes Then
          e.Cancel = True
          Exit Sub
        End If
      End If
    End If
    If Not IsNothing(mHomePanel) Then
      Dim mw = TryCast(TryCast(mHomePanel, ContentItem).Content, MainNavigationWindow)
      If Not IsNothing(mw) Then mHomePanel.Tag = mw.GetCurrentModuleCode()
    End If

    Try
      LogOut(True)
    Catch ex As Exception
      e.Cancel = True
      ErrorHandler(ex)
    End Try


    If (Not mBOS.DemoMode) Then
      ' Halting the sheduled pinging
      TimerPing.IsEnabled = False
      If AccKey IsNot Nothing Then
        AccKey.ReleaseUnit()
        AccKey = Nothing
      End If
    End If
  End Sub
  ''' <summary>
  ''' Clears the session's status bar content, saves the current module for the next ShowHomePanel,
  ''' clears the stored TBC password and stops notifications.
  ''' </summary>
  Public Overrides Sub LogOutApp()
    StatusBarWagesDate.Content = ""
    StatusBarWagesDate.IsEnabled = False
    StatusBarKeySerial.Content = ""
    If Not IsNothing(mHomePanel) Then
      Dim mw = TryCast(TryCast(mHomePanel, ContentItem).Content, MainNavigationWindow)
      If Not IsNothing(mw) Then mHomePanel.Tag = mw.GetCurrentModuleCode()
    End If
    mBOS.TBCPassword = ""
    NotificationsProcessorDispose()
  End Sub

  ''' <summary>
  ''' The processor field is cleared before the timer is disposed; a callback already running keeps
  ''' its own local reference.
  ''' </summary>
  Private Sub NotificationsProcessorDispose()
    NotificationsProcessor = Nothing
    If NotificationsTimer IsNot Nothing Then
      NotificationsTimer.Dispose()
      NotificationsTimer = Nothing
    End If
  End Sub

  ''' <summary>
  ''' Runs on a thread-pool thread and checks for an update once per login and for exchange rates
  ''' once, setting flags on the processor so later ticks skip finished work. Monitor.TryEnter skips
  ''' a tick while an earlier one is still working instead of waiting. If notifications are
  ''' disabled, the timer is stopped entirely.
  ''' </summary>
  Private Sub NotificationsTimerEventHandler(ByVal stateInfo As Object)
    If Not IsNothing(mBOS) AndAlso mBOS.IsLoggedIn Then
      ' A local copy keeps the processor reachable even if logout clears the field while this tick
      ' runs.
      Dim NotificationsProcessor = CType(Me.NotificationsProcessor, NotificationsProcessor)
      If Not (NotificationsProcessor Is Nothing) Then
        If Not NotificationsProcessor.IsNotificationsEnabled() Then
          NotificationsProcessorDispose()
          Exit Sub
        End If
        Dim CheckProcData As String = "UnKnown"
        If (System.Threading.Monitor.TryEnter(NotificationsProcessor)) Then
          Try
            ' The worker thread gets the UI culture so that resource strings come out in the
            ' user's language.
            SettingsHelper.SetCurrentThreadCulture(UI.Settings.GetCurrentCultureName())
            Using connection As SqlClient.SqlConnection = mBOS.ConnectionManager.CreateConnection(mBOS.DatabaseName, mBOS.SqlServer, False)
              If Not NotificationsProcessor.IsCheckedUpdateVersion Then
                ' The config demo flag, not mBOS.DemoMode, decides whether the update server is
                ' asked.
                If Not IsDemoModeFromConfig Then
                  CheckProcData = "CheckUpdateAvailable"
                  Dim message As String = ""
                  Dim AppUpdateRequest = SettingsHelper.GetApplicationUpdateRequest
                  appUpdateResponse = BOS().CSBase.GetApplicationUpdateResponse(AppUpdateRequest, message)
                  If appUpdateResponse IsNot Nothing Then
                    If Not appUpdateResponse.InSupport Then
                      ' The glyph change goes through a dispatcher because this code runs off the
                      ' UI thread.
                      UI.Settings.HostingEnvironment.Dispatcher.BeginInvoke(CType(Sub()
                                                                                    StatusBarKeySerial.Glyph = UI.Settings.GetImage("info_16_white.png")
                                                                                  End Sub, Action), Windows.Threading.DispatcherPriority.Loaded)
                    End If
                    ' A token returned with the update response is stored for the key, so the next
                    ' ValidateToken can find it locally.
                    If Not String.IsNullOrWhiteSpace(appUpdateResponse.Token) AndAlso AccKey IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(AccKey.SerialNumber) Then
                      Using conn = mBOS.ConnectionManager.CreateSQLMasterDBConnection
                        Dim tokenManager = New AppKeyTokensManager(conn)
                        tokenManager.Store(AccKey.SerialNumber, appUpdateResponse.Token)
                      End Using
                    End If

                    If appUpdateResponse.isAvailalble Then
                      UpdateAvailable = appUpdateResponse.isAvailalble
                      Dim notificationModel = New UI.ToastNotificationViewModel With {.Caption = Core.Resources.UpdateAvailable}
                      notificationModel.Text = notificationModel.Caption
                      notificationModel.HistoryItem = New UI.HistoryItem(UI.HistoryItem.ItemCategory.service)
                      With notificationModel.HistoryItem
                        .Icon = "software_update_available_16.png"
                        .Type = HistoryItemTypes.OutdateSystem
                        .Description = notificationModel.Caption
                        .Details = notificationModel.Caption
                      End With
                      ShowNotificationAsync(notificationModel)
                    End If
                  End If
                End If
                ' Marked as checked even in demo mode or without a server response, so this check
                ' runs once per login.
                NotificationsProcessor.IsCheckedUpdateVersion = True
                SettingsHelper.ResetApplicationUpdateRequest()
              End If

              If NotificationsProcessor.ImportExchangeRates AndAlso Not NotificationsProcessor.ExchangeRatesChecked Then
                CheckProcData = "ImportExchangeRates"
                Dim message As String = ""
                Dim _EndDate As Date = Today
                ' The import range ends today and starts NotificationsCheckPreviousDays earlier; a
                ' value of 3 spans four calendar days.
                Dim _BeginDate As Date = DateAdd(DateInterval.Day, -NotificationsProcessor.NotificationsCheckPreviousDays, Today)
                Dim ret = NotificationsProcessor.TryImportExchangeRates(connection, _BeginDate, _EndDate, message)
                ' None shows nothing; Err shows the error message, Completed a done text,
                ' NewRatesFound the done text with the date range, and any other result a warning.
                If ret <> NotificationsProcessorBase.ImportExchangeRatesResults.None Then
                  Dim notificationModel = New UI.ToastNotificationViewModel With {.Caption = Core.GE.Resources.CBExchangeRatesShort}
                  notificationModel.HistoryItem = New UI.HistoryItem(UI.HistoryItem.ItemCategory.service)
                  If ret = NotificationsProcessorBase.ImportExchangeRatesResults.Err Then
                    notificationModel.Image = SettingsHelper.CreateCoreImageUri("error_48.png")
                    notificationModel.Text = message
                    notificationModel.HistoryItem.Icon = "error_16.png"
                  ElseIf ret = NotificationsProcessorBase.ImportExchangeRatesResults.Completed Then
                    notificationModel.Image = SettingsHelper.CreateCoreImageUri("accept_48.png")
                    notificationModel.Text = Core.GE.Resources.ImportExchangeRatesCompleted
                    notificationModel.HistoryItem.Icon = "accept_16.png"
                  ElseIf ret = NotificationsProcessorBase.ImportExchangeRatesResults.NewRatesFound Then
                    notificationModel.Image = SettingsHelper.CreateCoreImageUri("accept_48.png")
                    notificationModel.Text = Core.GE.Resources.ImportExchangeRatesCompleted & " " &
                                             FormatDDMMYY(_BeginDate) & " - " & FormatDDMMYY(_EndDate)
                    notificationModel.HistoryItem.Icon = "accept_16.png"
                  Else
                    notificationModel.Image = SettingsHelper.CreateCoreImageUri("warning_48.png")
                    notificationModel.Text = Core.Resources.CBAImportExchangeRatesWarning
                    notificationModel.HistoryItem.Icon = "warning_16.png"
                  End If
                  With notificationModel.HistoryItem
                    .Type = HistoryItemTypes.DailyExchangeRates
                    .Description = notificationModel.Caption
                    .Details = notificationModel.Text
                  End With
                  ShowNotificationAsync(notificationModel)
                End If
                ' Set after any attempt that did not throw, so a failed import is not retried on
                ' later ticks; an exception leaves the flag unset for the next tick.
                NotificationsProcessor.ExchangeRatesChecked = True
              End If
            End Using
          Catch exc As Exception
            ' Endpoint-not-found errors are not logged; other errors are logged with the step
            ' recorded in CheckProcData.
            If Not TypeOf exc Is ServiceModel.EndpointNotFoundException Then UI.Settings.GibraltarLogWarning($"NotificationsTimerEventHandler (Database - {mBOS.DatabaseName}, TIN - {NotificationsProcessor.TaxCode}, TraceLog - {CheckProcData})", $"Exception - {exc.Message}")
          Finally
            ' The lock is released in Finally so a failing tick does not block all later ones.
            System.Threading.Monitor.Exit(NotificationsProcessor)
          End Try
        End If
      End If
    End If
  End Sub

  ''' <summary>
  ''' Maps B2B document types to history item types; every type other than the three listed becomes
  ''' a reconciliation statement.
  ''' </summary>
  Private Function GetHistoryItemType(docType As QuataVik.b2b.DocumentType) As HistoryItemTypes
    Select Case docType
      Case QuataVik.b2b.DocumentType.InvoiceForPayment
        Return HistoryItemTypes.IncomingB2BInvoiceForPayment
      Case QuataVik.b2b.DocumentType.waybill
        Return HistoryItemTypes.IncomingB2BWayBill
      Case QuataVik.b2b.DocumentType.PurchaseOrder
        Return HistoryItemTypes.IncomingB2BPurchaseOrder
      Case Else
        Return HistoryItemTypes.IncomingB2BReconciliationStatement
    End Select
  End Function
  ''' <summary>
  ''' The status bar shows the working period as formatted start and end dates, the wages month and
  ''' the key info. The wages item is visible only when CanAccessDB with the argument 2 allows it
  ''' for the current user and database.
  ''' </summary>
  Public Overrides Sub RefreshWorkPeriodStatusBar()
    Dim BegD, EndD As Date, IsClosed As Boolean
    mBOS.CS.GetWorkingPeriod(BegD, EndD, IsClosed)
    StatusBarWorkPeriod.Content = Core.Resources.WorkPeriodShort + " " + BegD.FormatDDMMYY + " - " + EndD.FormatDDMMYY

    Using conn = BOS.ConnectionManager.CreateSQLMasterDBConnection
      StatusBarWagesDate.IsVisible = BOS.ConnectionManager.CanAccessDB(BOS.UserId, BOS.DatabaseName, 2, conn)
    End Using
    StatusBarWagesDate.IsEnabled = True
    Dim WagesCalcDate As Date = mBOS.Params.WgCalcDate
    ' The wages month is written as the month name, the year and the short-year suffix, inside the
    ' WGCalcMonthYear format.
    StatusBarWagesDate.Content = String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.WGCalcMonthYear, DateExtension.MonthName(WagesCalcDate, False) & " " & Year(WagesCalcDate) & Core.Resources.DtocShortYear)
    StatusBarKeySerial.Content = Main.GetKeyInfo
  End Sub

  ''' <summary>
  ''' Document history items open by Guid id; partner, material, service and employee items open by
  ''' integer id in their own windows. Service items open exchange rates, which can be edited with
  ''' rights in either the accountant or the bank subsystem, or start the update flow. Ids that fail
  ''' to parse throw, and ErrorHandler shows the error.
  ''' </summary>
  Public Overrides Sub HistoryItemClick(ByVal itm As UI.HistoryItem)
    Try
      If itm.Category = UI.HistoryItem.ItemCategory.Document Then
        Select Case itm.Type
          Case UI.HistoryItemTypes.Document
            ShowDocument(Guid.Parse(itm.Id))
          Case UI.HistoryItemTypes.Partner
            Dim win = New WPFClient.PartnerDocumentWindow With {.Doc = New BusinessObjects.Partner(mBOS, Integer.Parse(itm.Id), True)}
            win.Show()
          Case UI.HistoryItemTypes.Material
            Dim win = New WPFClient.MaterialDocumentWindow With {.Doc = New BusinessObjects.Material(mBOS, Integer.Parse(itm.Id))}
            win.Show()
          Case UI.HistoryItemTypes.Service
            Dim win = New WPFClient.ServiceDocumentWindow With {.Doc = New BusinessObjects.Service(mBOS, Integer.Parse(itm.Id))}
            win.Show()
          Case UI.HistoryItemTypes.Employee
            Dim win = New WPFClient.Directories.EmployeeDocumentWindow With {.Doc = New BusinessObjects.Employee(mBOS, Integer.Parse(itm.Id))}
            win.Show()
        End Select
      ElseIf itm.Category = UI.HistoryItem.ItemCategory.service Then
        Select Case itm.Type
          Case UI.HistoryItemTypes.DailyExchangeRates
            Dim dv As New WPFClient.Directories.RatesOfExchangeDataView(True) With {.AllowOperation = mBOS.UserAccess(SubSystemTypes.AccountantSS, NavigationBarCommands.ExchangeRates, False) OrElse mBOS.UserAccess(SubSystemTypes.BankSS, NavigationBarCommands.ExchangeRates, False)}
            dv.Show()
          Case UI.HistoryItemTypes.OutdateSystem
            TryUpdateSystemWithOldMethodSupport()
        End Select
      End If
    Catch ex As Exception
      ErrorHandler(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Empty when no key object exists, unlike GetKey, which returns DEMO.
  ''' </summary>
  Public Overrides Function GetAppKeyCode() As String
    Return If(IsNothing(AccKey), String.Empty, AccKey.SerialNumber)
  End Function
End Class
