' Provides the shared startup, preference, theming, image, caption and error-handling services for
' the WPF desktop client, all as members of one module. InitCore has to run first: it installs the
' localizers for the current UI culture, creates the brushes, builds the resource-name indexes
' that GetImage relies on, and may start a Gibraltar logging session. It also empties the temp
' folder and registers the class handlers and the assembly-resolve hook. InitHostingEnvironment
' then stores the main window, and most later members read the business-objects server, resources
' and fonts through it. User preferences are read from the current user's registry key named by
' SettingsHelper.RegistryKey and are cached in module fields. ErrorHandler is the common sink that
' turns service and client exceptions into ASException before showing the error window.
Imports System.Configuration
Imports System.Threading
Imports System.Runtime.InteropServices
Imports Gibraltar.Agent
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media
Imports DevExpress.Spreadsheet

Imports System.ServiceModel
Imports QuataVik.b2b.V2

Imports DevExpress.Xpf.Grid.Themes
Imports DevExpress.Xpf.Utils.Themes
Imports DevExpress.Xpf.Printing
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports DevExpress.XtraPrinting.Localization
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Ribbon
Imports DevExpress.Mvvm
Imports QuataVik

Public Module Settings

    ''' <summary>
    ''' Fault codes that ErrorHandler matches against the first character of a FaultException code
    ''' name.
    ''' </summary>
    Private Structure ServiceConsts
        ''' <summary>
        ''' A fault code starting with "1" is shown as an information message, "3" as an error, and
        ''' "2" as a plain ASException; only these three are checked by ErrorHandler.
        ''' </summary>
        Public Const FaultInfoCode As String = "1"
        Public Const FaultWarningCode As String = "2"
        Public Const FaultErrorCode As String = "3"
        Public Const FaultFatalErrorCode As String = "4"
    End Structure

    ''' <summary>
    ''' The main window stored by InitHostingEnvironment. HostingEnvironment, SetFonts, the brush
    ''' getters, the toast service, ErrorHandler and the B2B helpers all read it, so it must be set
    ''' before those members are used.
    ''' </summary>
    Private mHostingEnvironment As MainWindowBase
    ''' <summary>
    ''' Created on first use by ToastNotificationService and then kept for the life of the process.
    ''' </summary>
    Private mNotificationService As DevExpress.Mvvm.UI.NotificationService

    ''' <summary>
    ''' Indexes of the compiled resources in the core assembly and in the application assembly. Each
    ''' maps a normalised key (lower case, "%20" removed) to the original key. InitCore fills both,
    ''' and until then IsCoreResourceExists and IsAppResourceExists return False, so GetImage
    ''' returns Nothing.
    ''' </summary>
    Private mCoreResourcesDict As Dictionary(Of String, String)
    Private mAppResourcesDict As Dictionary(Of String, String)

    ''' <summary>
    ''' Shared brushes created by InitCore: a yellow brush at 30% opacity and a dark gray brush.
    ''' Both are Nothing until InitCore has run.
    ''' </summary>
    Public RequiredBush As SolidColorBrush
    Public ReadOnlyBush As SolidColorBrush

    ''' <summary>
    ''' Appended to an assembly name to form the "&lt;AssemblyName&gt;.g" resource name, which is
    ''' where WPF stores compiled XAML and resource files such as images.
    ''' </summary>
    Private Const resourcesStringSuffix As String = ".g"

    ''' <summary>
    ''' Shell API that sets the AppUserModelID of the process, which Windows uses to group taskbar
    ''' buttons. SetAppUserModelID calls it.
    ''' </summary>
    Private Declare Function SetCurrentProcessExplicitAppUserModelID Lib "Shell32.dll" (<MarshalAs(UnmanagedType.LPWStr)> AppID As String) As Int32

    ''' <summary>
    ''' Cached font preferences. An empty family or a size of 0 means the value has not been read
    ''' yet, so GetFontFamily and GetFontSize read the registry again.
    ''' </summary>
    Private mFontFamily As String
    Private mFontSize As Double

    ''' <summary>
    ''' Telemetry participation flag. The value 1 means the user participates; InitCore fills it and
    ''' Set_CEIP_status changes it. Every Gibraltar logging helper except ReportException checks it.
    ''' </summary>
    Private mParticipateCEIP As Integer

    Private mApplicationThemeName As String
    ''' <summary>
    ''' Caches the result of IsApplicationThemeOffice2013 after its first read.
    ''' </summary>
    Private IsDefinedApplicationTheme As Boolean = False
    Private IsApplicationThemeOffice2013Inner As Boolean

    ''' <summary>
    ''' Keeps the AssemblyResolve handler from being attached more than once when InitCore runs
    ''' again.
    ''' </summary>
    Private ResolveAssemblyHandlerisSet As Boolean = False

    ''' <summary>
    ''' The optional application assembly supplies a second image index for GetImage. Without it,
    ''' GetImage only finds images in the core assembly.
    ''' </summary>
    Public Sub InitCore(Optional mAppAssembly As Reflection.Assembly = Nothing)
        ' Is compares object references, so a localizer set is installed only when the current UI
        ' culture is the same CultureInfo instance held by SettingsHelper. Any other culture keeps
        ' the library's default strings.
        If System.Threading.Thread.CurrentThread.CurrentUICulture Is SettingsHelper.AM_Culture Then
            DevExpress.Utils.Localization.XtraLocalizer(Of DevExpress.Xpf.Grid.GridControlStringId).Active = New AsGridLocaLizer()
            DevExpress.Utils.Localization.XtraLocalizer(Of DevExpress.Xpf.Ribbon.RibbonControlStringId).Active = New AsRibbonLocaLizer()
            DevExpress.Xpf.Editors.EditorLocalizer.Active = New AsEditorsLocaLizer()
            DevExpress.Utils.Localization.XtraLocalizer(Of DevExpress.Xpf.Core.DXMessageBoxStringId).Active = New AsMsgBoxLocaLizer()
            DevExpress.Utils.Localization.XtraLocalizer(Of DevExpress.Xpf.Core.SearchPanelStringId).Active = New AsSearchPanelLocaLizer()
            DevExpress.Utils.Localization.XtraLocalizer(Of DevExpress.Xpf.NavBar.NavBarStringId).Active = New AsNavBarLocalizer()
            DevExpress.Utils.Localization.XtraLocalizer(Of DevExpress.Xpf.Docking.Base.DockingStringId).Active = New AsDockingLocalizer()
            DevExpress.Utils.Localization.XtraLocalizer(Of DevExpress.Xpf.Core.ConditionalFormatting.ConditionalFormattingStringId).Active = New AsConditionalFormattingLocaLizer()

            PreviewLocalizer.Active = New AsReportPreviewLocaLizer()
        ElseIf System.Threading.Thread.CurrentThread.CurrentUICulture Is SettingsHelper.GE_Culture Then
            DevExpress.Utils.Localization.XtraLocalizer(Of DevExpress.Xpf.Grid.GridControlStringId).Active = New AsGridLocaLizerGE()
            DevExpress.Utils.Localization.XtraLocalizer(Of DevExpress.Xpf.Ribbon.RibbonControlStringId).Active = New AsRibbonLocaLizerGE()
            DevExpress.Xpf.Editors.EditorLocalizer.Active = New AsEditorsLocaLizerGE()
            DevExpress.Utils.Localization.XtraLocalizer(Of DevExpress.Xpf.Core.DXMessageBoxStringId).Active = New AsMsgBoxLocaLizerGE()
            DevExpress.Utils.Localization.XtraLocalizer(Of DevExpress.Xpf.Core.SearchPanelStringId).Active = New AsSearchPanelLocaLizerGE()
            DevExpress.Utils.Localization.XtraLocalizer(Of DevExpress.Xpf.NavBar.NavBarStringId).Active = New AsNavBarLocalizerGE()
            DevExpress.Utils.Localization.XtraLocalizer(Of DevExpress.Xpf.Docking.Base.DockingStringId).Active = New AsDockingLocalizerGE()
            DevExpress.Utils.Localization.XtraLocalizer(Of DevExpress.Xpf.Core.ConditionalFormatting.ConditionalFormattingStringId).Active = New AsConditionalFormattingLocaLizerGE()
        End If

        ' The brushes are created in every call, whatever the culture is.
        RequiredBush = New SolidColorBrush(System.Windows.Media.Colors.Yellow)
        RequiredBush.Opacity = 0.3
        ReadOnlyBush = New SolidColorBrush(System.Windows.Media.Colors.DarkGray)

        ' GetResourceSet(culture, True, True) creates the set if needed and falls back to parent
        ' cultures. Enumerating it yields every key in the assembly's .g resources.
        mCoreResourcesDict = New Dictionary(Of String, String)
        Dim coreAssembly As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
        ' For example, an assembly named "X" has its compiled resources under "X.g".
        Dim mResourceManString As String = coreAssembly.GetName().Name & resourcesStringSuffix
        For Each itm As DictionaryEntry In New System.Resources.ResourceManager(mResourceManString, coreAssembly).GetResourceSet(Thread.CurrentThread.CurrentUICulture, True, True)
            ' The "%20" is stripped because the stored keys keep spaces URL-encoded, while the
            ' lookups in IsCoreResourceExists strip plain spaces. For example, "images/my
            ' icon.png" is stored as "images/my%20icon.png" and indexed as "images/myicon.png",
            ' and a lookup of "Images/my icon.png" reduces to the same string. Keys must stay
            ' distinct after this normalisation, because Dictionary.Add rejects a repeated key.
            mCoreResourcesDict.Add(itm.Key.ToString().ToLower.Replace("%20", ""), itm.Key.ToString())
        Next

        ' The application index is always recreated, even when empty, so IsAppResourceExists sees
        ' a non-null dictionary once InitCore has run.
        mAppResourcesDict = New Dictionary(Of String, String)
        If mAppAssembly IsNot Nothing Then
            mResourceManString = mAppAssembly.GetName().Name & resourcesStringSuffix
            For Each itm As DictionaryEntry In New System.Resources.ResourceManager(mResourceManString, mAppAssembly).GetResourceSet(Thread.CurrentThread.CurrentUICulture, True, True)
                mAppResourcesDict.Add(itm.Key.ToString().ToLower.Replace("%20", ""), itm.Key.ToString())
            Next
        End If

        ' Sets the AppUserModelID before any window is shown.
        SetAppUserModelID()

        ' Reads the participation flag once. The Initializing handler is attached before
        ' StartSession so that the settings in Log_Initializing apply to the session that is being
        ' started.
        mParticipateCEIP = Get_CEIP_status()
        If mParticipateCEIP = 1 Then
            AddHandler Log.Initializing, AddressOf Log_Initializing
            Log.StartSession()
            Log.SendSessionsOnExit = True
        End If

        ' Empties the temp folder at startup. Files that are still locked are skipped and not
        ' reported.
        CleanTmp()

        ' Class handlers apply to every DateEdit and PopupCalcEdit in the process, so a
        ' double-click selects the whole text in any of them.
        EventManager.RegisterClassHandler(GetType(DevExpress.Xpf.Editors.DateEdit), Control.MouseDoubleClickEvent, New System.Windows.RoutedEventHandler(AddressOf TextBoxSelectAll))
        EventManager.RegisterClassHandler(GetType(DevExpress.Xpf.Editors.PopupCalcEdit), Control.MouseDoubleClickEvent, New System.Windows.RoutedEventHandler(AddressOf TextBoxSelectAll))

        ' Repeated InitCore calls would otherwise attach ResolveAssembly again.
        If Not ResolveAssemblyHandlerisSet Then
            AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveAssembly
            ResolveAssemblyHandlerisSet = True
        End If


    End Sub

    ''' <summary>
    ''' Only runs on NT-family Windows whose version is 6.1 or has major version 7. Other versions
    ''' keep the default AppUserModelID.
    ''' </summary>
    Private Sub SetAppUserModelID()
        Dim osInfo As OperatingSystem = Environment.OSVersion
        If osInfo.Platform = PlatformID.Win32NT Then
            If (osInfo.Version.Major = 6 AndAlso osInfo.Version.Minor = 1) OrElse osInfo.Version.Major = 7 Then
                ' The process id is part of the ID, so each running process gets its own
                ' AppUserModelID, for example "QuataVik.<SystemType>.6.1234" for process 1234.
                SetCurrentProcessExplicitAppUserModelID("QuataVik." & SettingsHelper.SystemType.ToString() & ".6." & Process.GetCurrentProcess().Id)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handler registered by InitCore for MouseDoubleClick. It selects all text in the editor that
    ''' raised the event and marks the event handled so it goes no further. Senders of any other
    ''' type are left alone.
    ''' </summary>
    Private Sub TextBoxSelectAll(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim dateEdit As DevExpress.Xpf.Editors.DateEdit = TryCast(sender, DevExpress.Xpf.Editors.DateEdit)
        If Not IsNothing(dateEdit) Then
            dateEdit.SelectAll()
            e.Handled = True
        Else
            Dim calcEdit As DevExpress.Xpf.Editors.PopupCalcEdit = TryCast(sender, DevExpress.Xpf.Editors.PopupCalcEdit)
            If Not IsNothing(calcEdit) Then
                calcEdit.SelectAll()
                e.Handled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Must be called before any member that dereferences HostingEnvironment(). Calling it again
    ''' replaces the stored window.
    ''' </summary>
    Public Sub InitHostingEnvironment(ByVal HostingEnvironment As MainWindowBase)
        mHostingEnvironment = HostingEnvironment
    End Sub

    Public Function HostingEnvironment() As MainWindowBase
        Return mHostingEnvironment
    End Function

    ''' <summary>
    ''' Fills the shared update request object from SettingsHelper with application, machine, SQL
    ''' Server and database details. HostingEnvironment must already be set, because the method
    ''' reads its BOS.
    ''' </summary>
    Public Sub AssignApplicationUpdateRequest()
        With SettingsHelper.GetApplicationUpdateRequest()
            .Application = SettingsHelper.SystemType
            .ApplicationVersion = SettingsHelper.AppVesion
            ' SalesManagement always reports localization 1, whatever the configured localization is.
            If SettingsHelper.SystemType = SystemTypes.SalesManagement Then
                .Localization = 1
            Else
                .Localization = SettingsHelper.Localization
            End If
            ' Uses the Windows machine GUID, or Guid.Empty when the registry value is absent.
            .Instance.ComputerId = GetMachineGuid()
            .Instance.ComputerName = Environment.MachineName
            .Instance.BaseDirectory = System.AppDomain.CurrentDomain.BaseDirectory()
            .Instance.OSVersion = String.Format("{0}, ({1}-bit)", Environment.OSVersion.VersionString.TrimEnd(), If(Environment.Is64BitOperatingSystem, "64", "32"))
            .Instance.DotNetVersion = SettingsHelper.GetDotNetVersionFromRegistry()
            .Instance.Fingerprint = QuataVik.Cloud.Client.RESTClient.GetFingerPrint()
            ' The database and msdb ids stay Guid.Empty, and serverVersion stays empty, when there
            ' is no business-objects server. They are written to the request after the If block,
            ' so they are always assigned.
            Dim dbId As Guid
            Dim serverVersion As String = ""
            Dim msdbId As Guid
            .SQLServer.Edition = ""
            .SQLServer.ObjectVersion = ""
            .DB.CompanyName = ""
            ' Without a server, SQLServer.Name and DB.Name are not touched, while Edition,
            ' ObjectVersion and CompanyName keep the empty strings set above.
            If Not IsNothing(HostingEnvironment().BOS()) Then
                Dim bos As BusinessObjectsServerBase = HostingEnvironment().BOS()
                .SQLServer.Name = bos.SqlServer
                .DB.Name = bos.DatabaseName
                .SQLServer.ObjectVersion = bos.CSBase().GetSqlObjectsInstalledVersion()
                ' The database id and company name need a logged-in session. Before login they are
                ' reported as empty.
                If bos.IsLoggedIn Then
                    dbId = CommonServicesBase.GetDatabaseId(bos.Connection, bos.DatabaseName)
                    .DB.CompanyName = bos.CoreParams.CompanyName
                Else
                    dbId = Guid.Empty
                    .DB.CompanyName = String.Empty
                End If
                ' A separate connection to the master database is opened only for the edition, the
                ' msdb id and the certificate lookup, and is disposed when the Using block ends.
                Using SQLMasterConnection As SqlClient.SqlConnection = bos.ConnectionManager.CreateSQLMasterDBConnection()
                    .SQLServer.Edition = bos.CSBase().GetSqlServerEdition(SQLMasterConnection, serverVersion)
                    msdbId = CommonServicesBase.GetDatabaseId(SQLMasterConnection, "msdb")
                    ' The certificate serial is looked up only when a key serial number is
                    ' present. A key with no matching certificate is reported as an empty serial,
                    ' and a blank key serial leaves CertificateSerialNumber as it was.
                    If Not String.IsNullOrWhiteSpace(.KeySerialNumber) Then
                        Dim akt As New AppKeyTokensManager(SQLMasterConnection)
                        Dim cert As System.Security.Cryptography.X509Certificates.X509Certificate2 = akt.Certificate(.KeySerialNumber)
                        If cert Is Nothing Then
                            .CertificateSerialNumber = ""
                        Else
                            .CertificateSerialNumber = cert.SerialNumber
                        End If
                    End If
                End Using
            End If
            .SQLServer.msdbId = msdbId
            .DB.Id = dbId
            .SQLServer.ServerVersion = serverVersion
        End With
    End Sub

    ''' <summary>
    ''' Returns Guid.Empty when the key or the value is missing. A value that is not in GUID format
    ''' makes the Guid constructor throw.
    ''' </summary>
    Private Function GetMachineGuid() As Guid
        Dim location As String = "SOFTWARE\Microsoft\Cryptography"
        Dim name As String = "MachineGuid"

        Dim view As Microsoft.Win32.RegistryView
        ' Opening the native view on a 64-bit OS means a 32-bit process reads the real key instead
        ' of the WOW64-redirected copy.
        view = If(Environment.Is64BitOperatingSystem, Microsoft.Win32.RegistryView.Registry64, Microsoft.Win32.RegistryView.Registry32)

        Using baseKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, view)
            Using regKey As Microsoft.Win32.RegistryKey = baseKey.OpenSubKey(location)

                If regKey IsNot Nothing Then
                    Dim Value As Object = regKey.GetValue(name)
                    If Value IsNot Nothing Then
                        Return New Guid(Value.ToString())
                    End If
                End If
            End Using
        End Using

        Return Guid.Empty
    End Function

    ''' <summary>
    ''' Returns the stored "CEIP" value and defaults to 1, which means participating, when the key
    ''' or the value is missing. A value that does not convert to an integer makes CInt throw.
    ''' </summary>
    Public Function Get_CEIP_status() As Integer
        Dim Res As Integer
        Dim rk As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SettingsHelper.RegistryKey, False)
        If rk Is Nothing Then
            Res = 1
        Else
            ' The key is opened read-only and closed right after the read.
            Res = CInt(rk.GetValue("CEIP", 1))
            rk.Close()
        End If
        Return Res
    End Function

    ''' <summary>
    ''' Updates the cached flag at once, so IsParamParticipateCEIP reflects the change even when the
    ''' registry write cannot happen. CreateSubKey creates the key if it is missing.
    ''' </summary>
    Public Sub Set_CEIP_status(value As Integer)
        mParticipateCEIP = value
        Dim rk As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(SettingsHelper.RegistryKey)
        If Not rk Is Nothing Then
            rk.SetValue("CEIP", value)
            rk.Close()
        End If
    End Sub

    ''' <summary>
    ''' Only the value 1 counts as participation; any other stored number switches logging off.
    ''' </summary>
    Public Function IsParamParticipateCEIP() As Boolean
        Return mParticipateCEIP = 1
    End Function

    ''' <summary>
    ''' These wrappers do nothing unless the user participates, so callers can log without checking
    ''' the flag first.
    ''' </summary>
    Public Sub GibraltarLogInformation(ByVal Caption As String, Optional ByVal Description As String = "", Optional Category As String = "System.Info")
        If IsParamParticipateCEIP() Then
            Log.Information(Category, Caption, Description)
        End If
    End Sub

    Public Sub GibraltarLogWarning(ByVal Caption As String, ByVal Description As String, Optional Category As String = "System.Info")
        If IsParamParticipateCEIP() Then
            Log.Warning(Category, Caption, Description)
        End If
    End Sub

    ''' <summary>
    ''' Gibraltar configuration callback attached by InitCore before StartSession. It turns off
    ''' email packaging, sends sessions automatically through the hosted service for this
    ''' application only, and disables all listed listener performance and event collectors.
    ''' </summary>
    Private Sub Log_Initializing(sender As Object, e As LogInitializingEventArgs)
        e.Configuration.Packager.AllowEmail = False
        e.Configuration.Server.AutoSendSessions = True
        e.Configuration.Server.SendAllApplications = False
        e.Configuration.Server.UseGibraltarService = True
        e.Configuration.Server.CustomerName = "Quatavik"

        With e.Configuration.Listener
            .EnableAssemblyEvents = False
            .EnableConsole = False
            .EnableDiskPerformance = False
            .EnableMemoryPerformance = False
            .EnableNetworkPerformance = False
            .EnablePowerEvents = False
            .EnableProcessPerformance = False
            .EnableSystemPerformance = False
            .EnableUserEvents = False
        End With
        ' The environment name comes from the "KeySN" registry value, which is an empty string
        ' when absent. If the key itself is missing, EnvironmentName is not set.
        Dim rk As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SettingsHelper.RegistryKey, False)
        If Not rk Is Nothing Then
            Dim keyName As String = CStr(rk.GetValue("KeySN", ""))
            rk.Close()
            e.Configuration.Publisher.EnvironmentName = keyName
        End If
        e.Configuration.Publisher.PromotionLevelName = "Release"
    End Sub

    ''' <summary>
    ''' Unlike the other Gibraltar helpers, this one does not check the participation flag.
    ''' </summary>
    Public Function Gibraltar_Agent_Log_ReportException(ByVal ex As Exception) As System.Windows.Forms.DialogResult
        Return Log.ReportException(ex, "App.Errors", False, True)
    End Function

    ''' <summary>
    ''' Ends the session only when one could have been started, because InitCore starts it only for
    ''' participants.
    ''' </summary>
    Public Sub Gibraltar_Agent_Log_EndSession()
        If IsParamParticipateCEIP() Then
            Log.EndSession()
        End If
    End Sub

    ''' <summary>
    ''' Returns True at once when the server already holds a completed B2B authentication. Otherwise
    ''' it shows the login dialog for the configured actor. Any exception, including a missing actor
    ''' id, is passed to ErrorHandler and the result is False.
    ''' </summary>
    Public Function Ensureb2bAuthenticationCompleted() As Boolean
        Try
            Dim actorId As Integer = HostingEnvironment.BOS.CoreParams.B2BActorId
            ' An actor id of zero or less means no actor is configured.
            If actorId <= 0 Then Throw New ASException(My.Resources.NotSelectedActorID)
            If HostingEnvironment.BOS.B2BAuthenticationCompleted Then
                Return True
            End If
            ' ShowDialog returns a nullable Boolean, and a closed dialog without a result counts
            ' as False in the If test below.
            Dim LoginWindow As New b2bLoginWindow(actorId, HostingEnvironment.BOS.CoreParams.B2BActorName, True, Nothing)
            If LoginWindow.ShowDialog Then
                ' The entered credentials are handed to the server, and the stored actor name is
                ' replaced only when the dialog returned a different one.
                HostingEnvironment.BOS.B2BAuthenticated(LoginWindow.UserName, LoginWindow.UserPassword)
                If HostingEnvironment.BOS.CoreParams.B2BActorName <> LoginWindow.ActorName Then
                    HostingEnvironment.BOS.CoreParams.B2BActorName = LoginWindow.ActorName
                End If
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ErrorHandler(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Shows the login dialog for the given actor without storing credentials. ActorName is cleared
    ''' first, so the caller gets an empty name whenever the result is False, including after an
    ''' exception.
    ''' </summary>
    Public Function CheckAccessToActor(ByVal ActorId As Integer, ByRef ActorName As String) As Boolean
        Try
            ActorName = ""
            If ActorId <= 0 Then Throw New ASException(My.Resources.NotSelectedActorID)
            Dim LoginWindow As New b2bLoginWindow(ActorId, ActorName, False, Nothing)
            If LoginWindow.ShowDialog Then
                ActorName = LoginWindow.ActorName
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ErrorHandler(ex)
            Return False
        End Try
    End Function

#Region "TmpSceduler"
    ''' <summary>
    ''' Deletes everything inside the temp folder, which is created first if it is missing. Creating
    ''' or listing the folder swallows its errors, and in that case nothing is deleted.
    ''' </summary>
    Private Sub CleanTmp()
        Dim d As Generic.IEnumerable(Of IO.DirectoryInfo) = Nothing
        Dim f As Generic.IEnumerable(Of IO.FileInfo) = Nothing

        Dim Dir As String = SettingsHelper.GetTempPath()
        Try
            If Not IO.Directory.Exists(Dir) Then
                IO.Directory.CreateDirectory(Dir)
            End If
            Dim ItemTmp As New IO.DirectoryInfo(Dir)
            If Not ItemTmp Is Nothing Then
                ' Both enumerations are lazy, so the items are read only by the loops below.
                d = ItemTmp.EnumerateDirectories()
                f = ItemTmp.EnumerateFiles()
            End If
        Catch ex As Exception
        End Try

        ' Subfolders are deleted recursively before the top-level files. Each deletion has its own
        ' Try, so one locked item does not stop the rest.
        If Not d Is Nothing Then
            For Each di As IO.DirectoryInfo In d
                Try
                    di.Delete(True)
                Catch ex As Exception
                End Try
            Next
        End If

        If Not f Is Nothing Then
            For Each fi As IO.FileInfo In f
                Try
                    fi.Delete()
                Catch ex As Exception
                End Try
            Next
        End If

    End Sub

    ''' <summary>
    ''' Makes sure the temp folder exists without touching its contents, unlike CleanTmp.
    ''' CreateDirectory also creates any missing parent folders.
    ''' </summary>
    Public Sub CreateTempPath()
        Dim Dir As String = SettingsHelper.GetTempPath()
        If Not IO.Directory.Exists(Dir) Then
            IO.Directory.CreateDirectory(Dir)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Gets the application theme name.
    ''' </summary>
    ''' <param name="GetFromRegistry">Gets the application theme name from the registry if it is <b>True</b>.</param>
    ''' <returns>The application theme name.</returns>
    ''' <remarks>If the <paramref name="GetFromRegistry"/> is set to <b>True</b>, the theme name is received from the registry.
    ''' Also, it allows to change the current application theme from the registry by set the <paramref name="GetFromRegistry"/> flag with the single <b>True</b> value.
    ''' </remarks>
    Public Function GetApplicationTheme(Optional ByVal GetFromRegistry As Boolean = False) As String
        ' The value is cached, and the registry is read only on first use or when
        ' GetFromRegistry is True. A stored name outside the accepted list falls back to the
        ' system default. For example, "Office2013Green" on an Accountant system becomes
        ' "Office2013", while on Trade or MarketPlace it is accepted because it is the default
        ' there.
        If String.IsNullOrWhiteSpace(mApplicationThemeName) OrElse GetFromRegistry Then
            Dim result As String
            Dim defaultApplicationThemeName As String = "Office2013"

            ' Trade and MarketPlace default to the green theme and SalesManagement to the orange
            ' one; every other system type uses "Office2013".
            If SettingsHelper.SystemType = SystemTypes.Trade OrElse SettingsHelper.SystemType = SystemTypes.MarketPlace Then
                defaultApplicationThemeName = "Office2013Green"
            ElseIf SettingsHelper.SystemType = SystemTypes.SalesManagement Then
                defaultApplicationThemeName = "Office2013Orange"
            End If

            Dim rk As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SettingsHelper.RegistryKey, False)

            If rk Is Nothing Then
                result = defaultApplicationThemeName
            Else
                result = CStr(rk.GetValue("ApplicationTheme", defaultApplicationThemeName))
                rk.Close()

                ' The default name is always part of the accepted list, so a default stored for
                ' this system type is kept.
                If Not result.Inlist(defaultApplicationThemeName, "Office2013", "Office2013DarkGray", "Office2013LightGray", "Office2010Blue", "Office2010Black", "Office2010Silver") Then
                    result = defaultApplicationThemeName
                End If
            End If

            mApplicationThemeName = result
        End If

        Return mApplicationThemeName
    End Function

    ''' <summary>
    ''' Gets the font family.
    ''' </summary>
    ''' <param name="GetFromRegistry">Gets the font family from the registry if it is <b>True</b>.</param>
    ''' <returns>The font family.</returns>
    ''' <remarks>If the <paramref name="GetFromRegistry"/> is set to <b>True</b>, the font family is received from the registry.
    ''' Also, it allows to change the current applicational font family from the registry by set the <paramref name="GetFromRegistry"/> flag with the single <b>True</b> value.
    ''' </remarks>
    Public Function GetFontFamily(Optional ByVal GetFromRegistry As Boolean = False) As String
        ' A missing key or value gives "Tahoma". A value stored as blank is cached as blank, so
        ' every later call reads the registry again.
        If String.IsNullOrWhiteSpace(mFontFamily) OrElse GetFromRegistry Then
            Dim rk As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SettingsHelper.RegistryKey, False)

            If rk Is Nothing Then
                mFontFamily = "Tahoma"
            Else
                mFontFamily = CStr(rk.GetValue("FontFamily", "Tahoma"))
                rk.Close()
            End If
        End If

        Return mFontFamily
    End Function

    ''' <summary>
    ''' Gets the font size.
    ''' </summary>
    ''' <param name="GetFromRegistry">Gets the font size from the registry if it is <b>True</b>.</param>
    ''' <returns>The font size.</returns>
    ''' <remarks>If the <paramref name="GetFromRegistry"/> is set to <b>True</b>, the font size is received from the registry.
    ''' Also, it allows to change the current applicational font size from the registry by set the <paramref name="GetFromRegistry"/> flag with the single <b>True</b> value.</remarks>
    Public Function GetFontSize(Optional ByVal GetFromRegistry As Boolean = False) As Double
        ' A size of 0 marks the value as unread. The stored text is parsed with the current
        ' culture, so for example "12.5" parses only where the decimal separator is a period. A
        ' missing value or text that cannot be parsed gives 12.
        If mFontSize = 0 OrElse GetFromRegistry Then
            Dim rk As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SettingsHelper.RegistryKey, False)

            If rk Is Nothing Then
                mFontSize = 12
            Else
                If Not Double.TryParse(CStr(rk.GetValue("FontSize", "12")), mFontSize) Then
                    mFontSize = 12
                End If

                rk.Close()
            End If
        End If

        Return mFontSize
    End Function

    ''' <summary>
    ''' Gets the current culture name.
    ''' </summary>
    ''' <param name="GetFromRegistry">Gets the current culture name from the registry if it is <b>True</b>.</param>
    ''' <returns>The current culture name.</returns>
    ''' <remarks>If the <paramref name="GetFromRegistry"/> is set to <b>True</b>, the culture id is received from the registry.</remarks>
    Public Function GetCurrentCultureName(Optional ByVal GetFromRegistry As Boolean = False) As String
        Return SettingsHelper.GetCurrentCultureName(GetFromRegistry)
    End Function

    ''' <summary>
    ''' Binds the target's font properties to the host window's FontSize and FontFamily, so later
    ''' changes on the host reach the target. Nothing happens when the host is not set yet.
    ''' </summary>
    Public Sub SetFonts(ByVal TargetControl As System.Windows.Window)
        If HostingEnvironment() IsNot Nothing Then
            Dim sizeBinding As New System.Windows.Data.Binding("FontSize")
            sizeBinding.Source = HostingEnvironment()
            TargetControl.SetBinding(System.Windows.Controls.Control.FontSizeProperty, sizeBinding)

            Dim fontFamilyBinding As New System.Windows.Data.Binding("FontFamily")
            fontFamilyBinding.Source = HostingEnvironment()
            TargetControl.SetBinding(System.Windows.Controls.Control.FontFamilyProperty, fontFamilyBinding)
        End If
    End Sub

    ''' <summary>
    ''' TableRow is a flow-content element, and the bindings still use the properties that Control
    ''' exposes.
    ''' </summary>
    Public Sub SetFonts(ByVal TargetControl As System.Windows.Documents.TableRow)
        If HostingEnvironment() IsNot Nothing Then
            Dim sizeBinding As New System.Windows.Data.Binding("FontSize")
            sizeBinding.Source = HostingEnvironment()
            TargetControl.SetBinding(System.Windows.Controls.Control.FontSizeProperty, sizeBinding)

            Dim fontFamilyBinding As New System.Windows.Data.Binding("FontFamily")
            fontFamilyBinding.Source = HostingEnvironment()
            TargetControl.SetBinding(System.Windows.Controls.Control.FontFamilyProperty, fontFamilyBinding)
        End If
    End Sub

    Public Sub SetFonts(ByVal TargetControl As UserControl)
        If HostingEnvironment() IsNot Nothing Then
            Dim sizeBinding As New System.Windows.Data.Binding("FontSize")
            sizeBinding.Source = HostingEnvironment()
            TargetControl.SetBinding(System.Windows.Controls.Control.FontSizeProperty, sizeBinding)

            Dim fontFamilyBinding As New System.Windows.Data.Binding("FontFamily")
            fontFamilyBinding.Source = HostingEnvironment()
            TargetControl.SetBinding(System.Windows.Controls.Control.FontFamilyProperty, fontFamilyBinding)
        End If
    End Sub

    ''' <summary>
    ''' Paragraph is a TextElement, so it binds through the TextElement properties.
    ''' </summary>
    Public Sub SetFonts(ByVal TargetControl As System.Windows.Documents.Paragraph)
        If HostingEnvironment() IsNot Nothing Then
            Dim sizeBinding As New System.Windows.Data.Binding("FontSize")
            sizeBinding.Source = HostingEnvironment()
            TargetControl.SetBinding(System.Windows.Documents.TextElement.FontSizeProperty, sizeBinding)

            Dim fontFamilyBinding As New System.Windows.Data.Binding("FontFamily")
            fontFamilyBinding.Source = HostingEnvironment()
            TargetControl.SetBinding(System.Windows.Documents.TextElement.FontFamilyProperty, fontFamilyBinding)
        End If
    End Sub

    ''' <summary>
    ''' This overload binds only the font size, and only for PasswordBoxEditExt and ContextMenu. Any
    ''' other control passes through unchanged.
    ''' </summary>
    Public Sub SetFonts(ByVal TargetControl As Control)
        If HostingEnvironment() IsNot Nothing Then
            Dim sizeBinding As New System.Windows.Data.Binding("FontSize")
            sizeBinding.Source = HostingEnvironment()
            If TypeOf TargetControl Is PasswordBoxEditExt Then
                CType(TargetControl, PasswordBoxEditExt).SetBinding(System.Windows.Documents.TextElement.FontSizeProperty, sizeBinding)
            ElseIf TypeOf TargetControl Is ContextMenu Then
                CType(TargetControl, ContextMenu).SetBinding(System.Windows.Documents.TextElement.FontSizeProperty, sizeBinding)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Looks up the spin-edit button border resource for the current theme and wraps it in a new
    ''' brush. The resource must be a Color. FindResource throws when the key is missing, and that
    ''' case, like any other failure, returns Nothing.
    ''' </summary>
    Public Function GetArrowBrush() As Media.Brush
        Dim resKey As New DevExpress.Xpf.Editors.Themes.SpinEditThemeKeyExtension
        resKey.ResourceKey = DevExpress.Xpf.Editors.Themes.SpinEditThemeKeys.Button_Border
        resKey.ThemeName = DevExpress.Xpf.Core.ApplicationThemeHelper.ApplicationThemeName
        Try
            Return New Media.SolidColorBrush(HostingEnvironment.FindResource(resKey))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the Foreground value of the main window ribbon through the TextEdit property
    ''' descriptor. The Office2010Black theme, or a missing descriptor, forces black.
    ''' </summary>
    Public Function GetForegroundBrush() As Media.Brush
        Dim dependencyPropertyDescriptor As System.ComponentModel.DependencyPropertyDescriptor =
                System.ComponentModel.DependencyPropertyDescriptor.FromProperty(Control.ForegroundProperty, GetType(DevExpress.Xpf.Editors.TextEdit))
        If DevExpress.Xpf.Core.ApplicationThemeHelper.ApplicationThemeName = "Office2010Black" OrElse IsNothing(dependencyPropertyDescriptor) Then
            Return Media.Brushes.Black
        End If

        ' Requires the host and its MainWindowRibbon to be set.
        Return dependencyPropertyDescriptor.GetValue(HostingEnvironment().MainWindowRibbon)
    End Function

    Public Function GetBackgroundBrush() As Media.Brush
        ' Any theme name containing "Silver", plus DXStyle, VS2010 and Office2010Blue, always gets
        ' white. For example, "Office2010Silver" returns white without a resource lookup.
        If DevExpress.Xpf.Core.ApplicationThemeHelper.ApplicationThemeName.Contains("Silver") OrElse _
           DevExpress.Xpf.Core.ApplicationThemeHelper.ApplicationThemeName.Inlist("DXStyle", "VS2010", "Office2010Blue") Then
            Return Media.Brushes.White
        End If

        ' Other themes use their floating-container window background. A resource that cannot be
        ' found returns Nothing.
        Dim resKey As New DevExpress.Xpf.Utils.Themes.FloatingContainerThemeKeyExtension
        resKey.ResourceKey = FloatingContainerThemeKey.WindowBackground
        resKey.ThemeName = DevExpress.Xpf.Core.ApplicationThemeHelper.ApplicationThemeName
        Try
            Return HostingEnvironment.FindResource(resKey)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' First tries the hot-track row resource for the current theme. If that lookup throws, it
    ''' retries with ThemeName cleared, which asks for the key that is not tied to any theme, and
    ''' returns Nothing only when both fail.
    ''' </summary>
    Public Function GetActiveRowBrush() As Media.Brush
        Dim resKey As New DevExpress.Xpf.Grid.Themes.GridRowThemeKeyExtension
        resKey.ResourceKey = GridRowThemeKeys.RowHotTrack
        resKey.ThemeName = DevExpress.Xpf.Core.ApplicationThemeHelper.ApplicationThemeName
        Try
            Return HostingEnvironment.FindResource(resKey)
        Catch
            Try
                resKey.ThemeName = Nothing
                Return HostingEnvironment.FindResource(resKey)
            Catch
                Return Nothing
            End Try
        End Try
    End Function

    ''' <summary>
    ''' The key is built only to read the theme name. The MetropolisLight theme gets light gray, and
    ''' every other theme gets the same brush as GetActiveRowBrush.
    ''' </summary>
    Public Function RepBulletBackgroundBrush() As Media.Brush
        Dim resKey As New DevExpress.Xpf.Grid.Themes.GridRowThemeKeyExtension
        resKey.ResourceKey = GridRowThemeKeys.RowHotTrack
        resKey.ThemeName = DevExpress.Xpf.Core.ApplicationThemeHelper.ApplicationThemeName
        If resKey.ThemeName = "MetropolisLight" Then
            Return Media.Brushes.LightGray
        Else
            Return GetActiveRowBrush()
        End If
    End Function

    ''' <summary>
    ''' Equal dates are valid; only an end date earlier than the begin date throws. IsWordPeriod
    ''' selects which of the two resource messages is used.
    ''' </summary>
    Public Sub ValidateWrongPeriod(DateBegin As Date, DateEnd As Date, Optional ByVal IsWordPeriod As Boolean = True)
        If DateEnd < DateBegin Then
            Throw New ASException(If(IsWordPeriod, My.Resources.WrongDatePeriod, My.Resources.ValidateWrongPeriod))
        End If
    End Sub

    ''' <summary>
    ''' True for Accountant, SalesManagement, BookKeeper and Trade; any other system type returns
    ''' False.
    ''' </summary>
    Friend Function ShowTransactionsSupport() As Boolean

        Select Case SettingsHelper.SystemType
            Case SystemTypes.Accountant
                Return True
            Case SystemTypes.SalesManagement
                Return True
            Case SystemTypes.BookKeeper
                Return True
            Case SystemTypes.Trade
                Return True
            Case Else
                Return False
        End Select

    End Function

    ''' <summary>
    ''' The exception message is passed to the Enterprise Library formatter as the "HEADER" context
    ''' entry, and the formatter's full text for the exception is returned.
    ''' </summary>
    Public Function GetMessageFromException(ByVal ex As Exception) As String
        Dim msgText As String = ex.Message
        Dim configAdditionalContext = New System.Collections.Specialized.NameValueCollection
        configAdditionalContext.Add("HEADER", msgText)
        Dim logLayOut As New Microsoft.Practices.EnterpriseLibrary.Logging.ExceptionFormatter(configAdditionalContext, String.Empty)
        Return logLayOut.GetMessage(ex)
    End Function

    ''' <summary>
    ''' Requires the host and its BOS to be set. A failed connection check becomes an ASException
    ''' whose two resource messages are joined by a line break.
    ''' </summary>
    Public Sub CheckConnectionState()
        If Not HostingEnvironment.BOS.CheckConnectionState() Then
            Throw New ASException(My.Resources.SQLServerCommunicationFail & ControlChars.NewLine & My.Resources.SQLCheckNetworkConfiguration)
        End If
    End Sub

    ''' <summary>
    ''' rk must be an open key owned by the caller, who also closes it. Width and Height are parsed
    ''' independently: a missing value gives the default, and a value that cannot be parsed or is
    ''' not greater than 0 also gives the default. For example, "0" or "-5" gives DefaultWidth,
    ''' while "800" gives 800.
    ''' </summary>
    Public Sub RestoreWindowSize(ByVal wnd As Window, ByVal rk As Microsoft.Win32.RegistryKey, ByVal DefaultWidth As Double, ByVal DefaultHeight As Double)
        Dim iWidth As Double = 0.0
        If Double.TryParse(rk.GetValue("Width", DefaultWidth).ToString(), iWidth) Then
            If iWidth > 0 Then
                wnd.Width = iWidth
            Else
                wnd.Width = DefaultWidth
            End If
        Else
            wnd.Width = DefaultWidth
        End If

        Dim iHeight As Double = 0.0
        If Double.TryParse(rk.GetValue("Height", DefaultHeight).ToString(), iHeight) Then
            If iHeight > 0 Then
                wnd.Height = iHeight
            Else
                wnd.Height = DefaultHeight
            End If
        Else
            wnd.Height = DefaultHeight
        End If
    End Sub

    ''' <summary>
    ''' Lazily created single instance. If creation throws, the field stays Nothing and the next
    ''' call tries again.
    ''' </summary>
    Public Function ToastNotificationService() As DevExpress.Mvvm.UI.NotificationService
        If mNotificationService Is Nothing Then
            mNotificationService = CreateToastNotificationService()
        End If
        Return mNotificationService
    End Function

    ''' <summary>
    ''' Needs the host window, because the custom template comes from its resources. A missing
    ''' template makes FindResource throw, and a resource that is not a DataTemplate makes
    ''' DirectCast throw.
    ''' </summary>
    Private Function CreateToastNotificationService() As DevExpress.Mvvm.UI.NotificationService
        Dim result As New DevExpress.Mvvm.UI.NotificationService
        result.PredefinedNotificationTemplate = DevExpress.Mvvm.UI.NotificationTemplate.ShortHeaderAndLongText
        result.PredefinedNotificationDuration = DevExpress.Mvvm.UI.PredefinedNotificationDuration.Default
        result.CustomNotificationPosition = DevExpress.Mvvm.UI.NotificationPosition.TopRight
        ' The template is looked up by a component key on ToastNotificationViewModel, which ties
        ' it to a resource dictionary defined for that type.
        result.CustomNotificationTemplate = DirectCast(HostingEnvironment.FindResource(New ComponentResourceKey(GetType(ToastNotificationViewModel), "CustomNotificationTemplate")), DataTemplate)
        result.UseWin8NotificationsIfAvailable = False
        Return result
    End Function

    ''' <summary>
    ''' Returns the saved export folder only when it still exists, and otherwise the process's
    ''' current directory. For example, a saved folder that was deleted since gives the current
    ''' directory.
    ''' </summary>
    Public Function GetExportDirectory() As String
        Dim ExportDirectory As String = ""
        Dim rk As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SettingsHelper.RegistryKey, False)
        If Not rk Is Nothing Then

            ExportDirectory = CStr(rk.GetValue("ExportDirectory", IO.Directory.GetCurrentDirectory))
        End If
        If rk Is Nothing OrElse Not IO.Directory.Exists(ExportDirectory) Then
            ExportDirectory = IO.Directory.GetCurrentDirectory()
        End If
        If rk IsNot Nothing Then
            rk.Close()
        End If
        Return ExportDirectory
    End Function

    ''' <summary>
    ''' Stores only the folder part of the given file path, for example "D:\Exports\a.xlsx" becomes
    ''' "D:\Exports". The key is created if missing.
    ''' </summary>
    Public Sub SaveExportDirectory(ByVal fileName As String)
        Dim rk As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(SettingsHelper.RegistryKey)
        rk.SetValue("ExportDirectory", IO.Path.GetDirectoryName(fileName))
        rk.Close()
    End Sub

    ''' <summary>
    ''' Assigns glyphs by item name. An item keeps its existing glyph when its name has no entry or
    ''' when GetImage finds no image, because only non-Nothing images are assigned. Some entries set
    ''' only the small or only the large name, and some use the same file for both sizes.
    ''' </summary>
    Public Sub SetCoreImages(ByVal MyBarManager As DevExpress.Xpf.Bars.BarManager)
        Dim MySmallImg As String
        Dim MyLargeImg As String
        For Each item As DevExpress.Xpf.Bars.BarItem In MyBarManager.Items
            MySmallImg = ""
            MyLargeImg = ""
            Select Case item.Name
                Case "bLogin"
                    MyLargeImg = "power_button_on_32.png"
                    MySmallImg = MyLargeImg
                Case "bLogout"
                    MyLargeImg = "power_button_off_32.png"
                    MySmallImg = MyLargeImg
                Case "bChangePassword"
                    MyLargeImg = "key_32.png"
                    MySmallImg = MyLargeImg
                Case "bOptionsWindow"
                    MyLargeImg = "options_32.png"
                    MySmallImg = MyLargeImg
                Case "bExit", "BarButtonClose"
                    MySmallImg = "close_16.png"
                    MyLargeImg = "close_32.png"
                Case "ExplorerPanelBarItem"
                    MyLargeImg = "pane_expand_32.png"
                    MySmallImg = MyLargeImg
                Case "HomePanelItem"
                    MySmallImg = "home_16.png"
                    MyLargeImg = "home_32.png"
                Case "cmdCopy"
                    MySmallImg = "copy_16.png"
                    MyLargeImg = "copy_32.png"
                Case "cmdPaste"
                    MySmallImg = "paste_16.png"
                    MyLargeImg = "paste_32.png"
                Case "btnCalc"
                    MySmallImg = "Calculator_16.png"
                    MyLargeImg = "Calculator_32.png"
                Case "btnCloseWindows"
                    MySmallImg = "close_all_windows_16.png"
                    MyLargeImg = "close_all_windows_32.png"
                Case "btnSpreadSheet"
                    MySmallImg = "spreadsheet_16.png"
                    MyLargeImg = "spreadsheet_32.png"
                Case "btnSpreadSheetOpen", "biFileOpen", "BarButtonOpen"
                    MySmallImg = "open_16.png"
                    MyLargeImg = "open_32.png"
                Case "btnRestoreConnection"
                    MySmallImg = "connect_16.png"
                    MyLargeImg = "connect_32.png"
                Case "bSelect"
                    MySmallImg = "select_all_16.png"
                    MyLargeImg = "select_all_32.png"
                Case "btnAddToFavorites"
                    MySmallImg = "Favorite_16.png"
                Case "btnRemoveFromFavorites"
                    MySmallImg = "favorite_delete_16.png"
                Case "BarButtonHelp"
                    MySmallImg = "help_16.png"
                    MyLargeImg = "help_32.png"
                Case "BarButtonAbout"
                    MySmallImg = "information_16.png"
                    MyLargeImg = "information_32.png"
                Case "BarButtonKB"
                    MySmallImg = "books_stack_16.png"
                    MyLargeImg = "books_stack_32.png"
                Case "BarButtonOnlineSupport"
                    MySmallImg = "TeamViewer_16.png"
                    MyLargeImg = "TeamViewer_32.png"
                Case "BarButtonLiveChat"
                    MySmallImg = "Chat_16.png"
                    MyLargeImg = "Chat_32.png"
                Case "BarButtonWebDownload"
                    MySmallImg = "download_16.png"
                    MyLargeImg = "download_32.png"
                Case "BarButtonCheckForUpdate"
                    MyLargeImg = "Update_32.png"
                Case "BarButtonUpdateAvailable"
                    MySmallImg = "software_update_available_16.png"
                    MyLargeImg = "software_update_available_32.png"
                Case "BarButtonYouTube"
                    MyLargeImg = "Youtube_32.png"
                Case "bDataViewAdd"
                    MySmallImg = "add_16.png"
                    MyLargeImg = "add_32.png"
                Case "bDataViewEdit"
                    MySmallImg = "edit_16.png"
                    MyLargeImg = "edit_32.png"
                Case "bDataViewDelete"
                    MySmallImg = "delete_16.png"
                    MyLargeImg = "delete_32.png"
                Case "bDataViewCreateCopy"
                    MySmallImg = "doc_copy_16.png"
                    MyLargeImg = "doc_copy_32.png"
                Case "bRefreshDataView", "bRefreshAll"
                    MyLargeImg = "refresh_32.png"
                    MySmallImg = MyLargeImg
                Case "bShowDataViewDialog"
                    MySmallImg = "table_refresh_16.png"
                    MyLargeImg = "table_refresh_32.png"
                Case "cmdGroupPanel"
                    MySmallImg = "group_panel_16.png"
                    MyLargeImg = "group_panel_32.png"
                Case "bExportToExcel"
                    MySmallImg = "table_export_excel_16.png"
                    MyLargeImg = "table_export_excel_32.png"
                Case "bDataViewDocument"
                    MySmallImg = "doc_preview_16.png"
                    MyLargeImg = "doc_preview_32.png"
                Case "bExportDocumentExcel", "biFileNew"
                    MySmallImg = "doc_export_excel_16.png"
                    MyLargeImg = "doc_export_excel_32.png"
                Case "bDocumentHistory"
                    MySmallImg = "history_16.png"
                    MyLargeImg = "history_32.png"
                Case "cmdShowTransactions"
                    ' The icon depends on the system type, in the same way LoadBarItemsTitles
                    ' picks the caption for this item.
                    Select Case SettingsHelper.SystemType
                        Case SystemTypes.Trade, SystemTypes.SalesManagement
                            MySmallImg = "show_row_details_16.png"
                            MyLargeImg = "show_row_details_32.png"
                        Case Else
                            MySmallImg = "show_transactions_16.png"
                            MyLargeImg = "show_transactions_32.png"
                    End Select
                Case "cmdFind"
                    MySmallImg = "find_16.png"
                    MyLargeImg = "find_32.png"
                Case "cmdAutoFilter"
                    MySmallImg = "table_filter_row_16.png"
                    MyLargeImg = "table_filter_row_32.png"
                Case "cmdClearSort"
                    MySmallImg = "sort_clear_all_16.png"
                    MyLargeImg = "sort_clear_all_32.png"
                Case "btnFilterSelected"
                    MySmallImg = "filter_selected_16.png"
                    MyLargeImg = "filter_selected_32.png"
                Case "bPrintPreview", "biFilePrintPreview"
                    MySmallImg = "table_preview_16.png"
                    MyLargeImg = "table_preview_32.png"
                Case "bPrint", "biFilePrint"
                    MySmallImg = "print_16.png"
                    MyLargeImg = "print_32.png"
                Case "bPrintOptions"
                    MySmallImg = "page_setup_16.png"
                    MyLargeImg = "page_setup_32.png"
                Case "bExportDocumentWord"
                    MySmallImg = "doc_export_word_16.png"
                    MyLargeImg = "doc_export_word_32.png"
                Case "bExportDocumentXML"
                    MySmallImg = "doc_export_xml_16.png"
                    MyLargeImg = "doc_export_xml_32.png"
                Case "chkReportDetail"
                    MySmallImg = "table_show_details_16.png"
                    MyLargeImg = "table_show_details_32.png"
                Case "bExpandCollapseNodes"
                    MySmallImg = "node-tree_16.png"
                    MyLargeImg = "node-tree_32.png"
                Case "cmdColumnChooser"
                    MySmallImg = "select_column_16.png"
                    MyLargeImg = "select_column_32.png"
                Case "cmdFilter"
                    MySmallImg = "Filter_16.png"
                    MyLargeImg = "Filter_32.png"
                Case "btnClearFilter"
                    MySmallImg = "Filter_clear_16.png"
                    MyLargeImg = "Filter_clear_32.png"

                ' These three use a 16-pixel file for the large glyph as well.
                Case "cmdExpandGroupLevel"
                    MySmallImg = "plus_minus_16.png"
                    MyLargeImg = MySmallImg
                Case "cmdExpandGroups"
                    MySmallImg = "plus_16.png"
                    MyLargeImg = MySmallImg
                Case "cmdCollapseGroups"
                    MySmallImg = "minus_16.png"
                    MyLargeImg = MySmallImg
                Case "chkShowGroupSummaryEditor"
                    MySmallImg = "report_16.png"
                    MyLargeImg = "report_32.png"
                Case "cmdSelectByMask", "cmdUnSelectByMask"
                    MyLargeImg = "select_row_condition_32.PNG"
                    MySmallImg = MyLargeImg
                Case "cmdCardView"
                    MySmallImg = "Card_View_16.png"
                    MyLargeImg = "Card_View_32.png"
                Case "cmdTreeView"
                    MySmallImg = "TreeView16.png"
                    MyLargeImg = "TreeView32.png"
                Case "cmdClearGroup"
                    MySmallImg = "ungroup_16.png"
                    MyLargeImg = MySmallImg
                Case "bLayoutSave"
                    MySmallImg = "layout_add16.png"
                    MyLargeImg = MySmallImg
                Case "bLayoutEdit"
                    MySmallImg = "layout_edit16.png"
                    MyLargeImg = MySmallImg
                Case "bLayoutLoad"
                    MySmallImg = "layout_icon16.png"
                    MyLargeImg = MySmallImg
                Case "bLayoutDefault"
                    MySmallImg = "layout_green_16.png"
                    MyLargeImg = MySmallImg
                Case "bGridLayout"
                    MySmallImg = "layout_icon16.png"
                    MyLargeImg = "layout_icon32.png"
                Case "BarButtonSave"
                    MySmallImg = "save_16.png"
                    MyLargeImg = "save_32.png"
                Case "BarButtonImport"
                    MySmallImg = "Import_16.png"
                    MyLargeImg = "Import_32.png"
                Case "BarButtonSelectAll"
                    MySmallImg = "cheked_all_16.png"
                    MyLargeImg = "cheked_all_32.png"
                Case "BarButtonUnselectAll"
                    MySmallImg = "uncheked_all_16.png"
                    MyLargeImg = "uncheked_all_32.png"
                Case "BarCheckItemPreserveState"
                    MySmallImg = "page_white_database_16.png"
                    MyLargeImg = "page_white_database_32.png"
                Case "BarCheckItemRegistredMakeDraft"
                    MySmallImg = "page_white_error_16.png"
                    MyLargeImg = "page_white_error_32.png"
                Case "BarCheckItemReregisterAll"
                    MySmallImg = "page_white_gear_16.png"
                    MyLargeImg = "page_white_gear_32.png"
                Case "StatusBarActualnessDateCorrect"
                    MySmallImg = "warning_16.png"
                    MyLargeImg = "warning_32.png"

                Case "bDetails"
                    MySmallImg = "open_new_window_16.png"
                    MyLargeImg = "open_new_window_32.png"
                Case "btnGroupColumns"
                    MySmallImg = "grouping_16.png"
                    MyLargeImg = "grouping_16.png"
            End Select
            ' Images are resolved with GetImage's default search, which starts in the core
            ' assembly and then tries the application assembly.
            If Not String.IsNullOrWhiteSpace(MySmallImg) Then
                Dim myimage As ImageSource = GetImage(MySmallImg)
                If Not IsNothing(myimage) Then
                    item.Glyph = myimage
                End If
            End If
            If Not String.IsNullOrWhiteSpace(MyLargeImg) Then
                Dim myLargeImage As System.Windows.Media.ImageSource = GetImage(MyLargeImg)
                If Not IsNothing(myLargeImage) Then
                    item.LargeGlyph = myLargeImage
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Assigns the group icon by group name through the same GetImage search. Each case fills only
    ''' the large name, so the groups receive Glyph, and groups with other names keep their current
    ''' icon.
    ''' </summary>
    Public Sub SetCoreImages(ByVal MyRibbonPage As DevExpress.Xpf.Ribbon.RibbonPage)
        Dim MySmallImg As String
        Dim MyLargeImg As String
        For Each item As DevExpress.Xpf.Ribbon.RibbonPageGroup In MyRibbonPage.Groups
            MySmallImg = ""
            MyLargeImg = ""
            Select Case item.Name
                Case "RibbonPageGroupRecords"
                    MyLargeImg = "add_small_32.png"
                Case "RibbonPageGroupDataView", "RibbonPageGroupView"
                    MyLargeImg = "table_16.png"
                Case "RibbonPageGroupPrint", "RibbonPagePrint"
                    MyLargeImg = "print_16.png"
                Case "RibbonPageGroupDocument"
                    MyLargeImg = "doc_preview_16.png"
                Case "RibbonPageGroupDataFilter"
                    MyLargeImg = "Filter_small_32.png"
                Case "RibbonPageGroupDataGroup"
                    MyLargeImg = "group_panel_16.png"
            End Select
            If Not String.IsNullOrWhiteSpace(MySmallImg) Then
                Dim myimage As ImageSource = GetImage(MySmallImg)
                If Not IsNothing(myimage) Then
                    item.SmallGlyph = myimage
                End If
            End If
            If Not String.IsNullOrWhiteSpace(MyLargeImg) Then
                Dim myLargeImage As ImageSource = GetImage(MyLargeImg)
                If Not IsNothing(myLargeImage) Then
                    item.Glyph = myLargeImage
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Evaluated once on first read and then cached, so a theme change made afterwards does not
    ''' update the result. The Green and Orange variants also count as Office2013.
    ''' </summary>
    Public ReadOnly Property IsApplicationThemeOffice2013() As Boolean
        Get
            If Not IsDefinedApplicationTheme Then
                IsApplicationThemeOffice2013Inner = ApplicationThemeHelper.ApplicationThemeName.Inlist("Office2013", "Office2013LightGray", "Office2013DarkGray", "Office2013Green", "Office2013Orange")
                IsDefinedApplicationTheme = True
            End If

            Return IsApplicationThemeOffice2013Inner
        End Get
    End Property

    ''' <summary>
    ''' Pack URI of the Images folder in the core UI assembly. AdditionalPath is appended as-is, so
    ''' "Icons/" gives ".../Images/Icons/"; it needs its own trailing slash before GetImage adds the
    ''' file name.
    ''' </summary>
    Public Function GetBaseUriPath(Optional ByVal AdditionalPath As String = "") As String
        Return "pack://application:,,,/QuataVik.Core.UI;component/Images/" & AdditionalPath
    End Function


    ''' <summary>
    ''' Pack URI of the Images folder in the entry application's own resources, built the same way
    ''' as GetBaseUriPath.
    ''' </summary>
    Public Function GetAppUriPath(Optional ByVal AdditionalPath As String = "") As String
        Return "pack://application:,,,/Images/" & AdditionalPath
    End Function

    ''' <summary>
    ''' Gets the image
    ''' </summary>
    ''' <param name="Image">The image name with extension.</param>
    ''' <param name="IsApplicationPath">if set to <c>true</c> then <paramref name="Image"/> is saught into application directory. Othervise is sought into QuataVik.Core.UI dll assembly directory.</param>
    ''' <param name="AdditionalPath">The additional path.</param>
    ''' <returns>The image</returns>
    Public Function GetImage(ByVal Image As String, Optional ByVal IsApplicationPath As Boolean = False, Optional ByVal AdditionalPath As String = "") As ImageSource
        ' Returns Nothing for a blank name or when no index contains the image. The search tries
        ' the preferred location first and the other location second, then the bare name.
        Dim result As ImageSource = Nothing

        If Not String.IsNullOrWhiteSpace(Image) Then
            Dim ImageSourceConverter As New ImageSourceConverter()
            Dim ResourcePath As String = ""
            'Can not find image in resouces. Try again ...
            For i As Integer = 0 To 1
                ' On the second pass the location flag is flipped, and the pass runs only when the
                ' first found nothing. For example, GetImage("close_16.png") first checks
                ' "images/close_16.png" in the core index under the core pack URI; if it is absent
                ' there, it checks the same key in the application index under the application
                ' pack URI.
                If IsNothing(result) Then
                    If i = 1 Then
                        IsApplicationPath = Not IsApplicationPath
                    End If
                    If IsApplicationPath Then
                        ResourcePath = GetAppUriPath(AdditionalPath)
                        If IsAppResourceExists(ResourcePath + Image) Then
                            result = TryCast(ImageSourceConverter.ConvertFromString(ResourcePath & Image), ImageSource)
                        End If
                    Else
                        ResourcePath = GetBaseUriPath(AdditionalPath)
                        If IsCoreResourceExists(ResourcePath + Image) Then
                            result = TryCast(ImageSourceConverter.ConvertFromString(ResourcePath & Image), ImageSource)
                        End If
                    End If
                End If
            Next
            ' Last resort: the name itself, which lets a caller pass a full pack URI or a relative
            ' path that one of the indexes knows.
            If IsNothing(result) Then
                If IsCoreResourceExists(Image) OrElse IsAppResourceExists(Image) Then
                    result = TryCast(ImageSourceConverter.ConvertFromString(Image), ImageSource)
                End If
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Maps the core pack prefix to "Images/", then lowers the case and removes spaces so the path
    ''' matches the normalised keys built in InitCore. The prefix replacement runs before lowering,
    ''' so it matches only the exact casing returned by GetBaseUriPath.
    ''' </summary>
    Private Function IsCoreResourceExists(ByVal resourcePath As String) As Boolean
        Return resourcePath IsNot Nothing AndAlso mCoreResourcesDict IsNot Nothing _
            AndAlso mCoreResourcesDict.ContainsKey(resourcePath.Replace("pack://application:,,,/QuataVik.Core.UI;component/Images/", "Images/").ToLower.Replace(" ", ""))
    End Function

    ''' <summary>
    ''' Same normalisation against the application index and the application pack prefix.
    ''' </summary>
    Private Function IsAppResourceExists(ByVal resourcePath As String) As Boolean
        Return resourcePath IsNot Nothing AndAlso mAppResourcesDict IsNot Nothing _
            AndAlso mAppResourcesDict.ContainsKey(resourcePath.Replace("pack://application:,,,/Images/", "Images/").ToLower.Replace(" ", ""))
    End Function

    ''' <summary>
    ''' Sets captions from the resources for known item names and leaves other items unchanged. Some
    ''' names share a caption, for example "bPrint" and "biFilePrint".
    ''' </summary>
    Public Sub LoadBarItemsTitles(ByVal MyBarManager As DevExpress.Xpf.Bars.BarManager)
        Dim b As DevExpress.Xpf.Bars.BarItemCollection = MyBarManager.Items
        For Each item As DevExpress.Xpf.Bars.BarItem In b
            Select Case item.Name
                Case "bDataViewAdd"
                    item.Content = My.Resources.NewAdd
                Case "bDataViewEdit"
                    item.Content = If(SettingsHelper.SystemType = SystemTypes.SalesManagement, My.Resources.Open, My.Resources.Edit)
                Case "bDataViewDelete"
                    item.Content = My.Resources.Delete
                Case "bDataViewCreateCopy"
                    item.Content = My.Resources.Copy
                Case "bRefreshDataView"
                    item.Content = My.Resources.Refresh
                Case "btnClearFilter"
                    item.Content = My.Resources.ClearFilter

                Case "bExportDocumentExcel"
                    item.Content = My.Resources.ExportToExcel
                Case "bExportDocumentXML"
                    item.Content = My.Resources.ExportToXML
                Case "bExportDocumentWord"
                    item.Content = My.Resources.ExportToWord
                Case "bExportDataViewToExcel"
                    item.Content = My.Resources.ReportExportExcel


                Case "cmdClearGroup"
                    item.Content = My.Resources.ClearGrouping
                Case "bShowDataViewDialog"
                    item.Content = My.Resources.ShowDialog
                Case "cmdAutoFilter"
                    item.Content = My.Resources.ShowFilterRow
                Case "cmdClearSort"
                    item.Content = My.Resources.ClearSortShort
                    ' This is the only entry that also sets a tooltip, so the short caption has
                    ' the full wording available on hover.
                    item.ToolTip = My.Resources.ClearSort

                Case "cmdFind", "cmdFindData"
                    item.Content = My.Resources.Find
                Case "cmdFindNext"
                    item.Content = My.Resources.FindNext
                Case "cmdFindPrevious"
                    item.Content = My.Resources.FindPrevious
                Case "FindGroup"
                    item.Content = My.Resources.Find

                Case "cmdSelectAll"
                    item.Content = My.Resources.SelectAll
                Case "bSelect"
                    item.Content = My.Resources.SelectRow
                Case "cmdSelectMarked"
                    item.Content = My.Resources.SelectMarked
                Case "cmdSelectByMask"
                    item.Content = My.Resources.SelectByCondition
                Case "cmdUnSelectByMask"
                    item.Content = My.Resources.UnSelectByCondition

                Case "cmdCopy"
                    item.Content = My.Resources.Copy
                Case "cmdPaste"
                    item.Content = My.Resources.Paste
                Case "bExportToExcel"
                    item.Content = My.Resources.ExportToExcel

                Case "bPrintPreview", "biFilePrintPreview"
                    item.Content = My.Resources.PrintPreview
                Case "bPrint", "biFilePrint"
                    item.Content = My.Resources.Print

                Case "cmdColors"
                    item.Content = My.Resources.Colors
                Case "bWorkingDate"
                    item.Content = My.Resources.CurrentDate
                Case "bReportPeriodBegin"
                    item.Content = My.Resources.BeginOfPeriodShort
                Case "bReportPeriodEnd"
                    item.Content = My.Resources.EndOfPeriodShort

                Case "bExportXls"
                    item.Content = My.Resources.ExportTo & " xls"
                Case "bExportXlsX"
                    item.Content = My.Resources.ExportTo & " xlsx"
                Case "bExportXlsXLargeData"
                    item.Content = My.Resources.ExportTo & " xlsx " & My.Resources.LargeData

                Case "btnFindNext"
                    item.Content = My.Resources.FindNext
                Case "chkSearchUp"
                    item.Content = My.Resources.SearchUp
                Case "chkIgnoreCase"
                    item.Content = My.Resources.IgnoreCase
                Case "chkMatchWholeWord"
                    item.Content = My.Resources.FindWholeWord
                Case "chkReportDetail"
                    item.Content = My.Resources.ShowDetails

                Case "btnFilterSelected", "btnFilterSelectedData"
                    item.Content = My.Resources.FilterSelected

                Case "chkExpandGroups"
                    item.Content = My.Resources.ExpandGroups
                Case "cmdExpandGroups"
                    item.Content = My.Resources.ExpandGroups
                Case "cmdCollapseGroups"
                    item.Content = My.Resources.CollapseGroups
                Case "cmdShowGroupSummaryEditor"
                    item.Content = My.Resources.ShowSubTotals

                Case "bPrintOptions"
                    item.Content = My.Resources.PreviewOptions
                Case "bDataViewDocument"
                    item.Content = My.Resources.PrintPreview
                Case "cmdFilter"
                    item.Content = My.Resources.Filter
                Case "cmdFilterCurrent"
                    item.Content = My.Resources.FilterByCurrentValue
                Case "cmdCopyFilter"
                    item.Content = My.Resources.CopyFilterString
                Case "cmdGroupPanel"
                    item.Content = My.Resources.GroupPanel
                Case "cmdColumnChooser"
                    item.Content = My.Resources.SelectColumns
                Case "bDocumentHistory"
                    item.Content = My.Resources.History
                Case "cmdShowTransactions"
                    ' The caption depends on the system type, in the same way SetCoreImages picks
                    ' the icon for this item.
                    Select Case SettingsHelper.SystemType
                        Case SystemTypes.Trade, SystemTypes.SalesManagement
                            item.Content = My.Resources.ViewMoreDetails
                        Case Else
                            item.Content = My.Resources.ViewTrans
                    End Select
                Case "cmdCardView"
                    item.Content = My.Resources.CardView
                Case "bRefreshAll"
                    item.Content = My.Resources.RefreshAll

                Case "bDetails"
                    item.Content = My.Resources.ViewDetails

                Case "biFileNew"
                    item.Content = My.Resources.FileNew
                Case "biFileOpen"
                    item.Content = My.Resources.Open
                Case "biFileSave"
                    item.Content = My.Resources.Save
                Case "biFileSaveAs"
                    item.Content = My.Resources.FileSaveAs

                Case "btnGroupColumns"
                    item.Content = My.Resources.GroupByColumns

            End Select
        Next
    End Sub

    ''' <summary>
    ''' Writes the metadata of a named data view into the element the writer currently has open, so
    ''' the caller must have started that element, because the first write is an attribute. A view
    ''' that cannot be found raises InvalidOperationException.
    ''' </summary>
    Public Sub ExportViewMetadata(ByVal writer As System.Xml.XmlWriter, ByVal name As String)
        Dim dv As IDataView = HostingEnvironment.DataView(name, False)
        If dv Is Nothing Then
            Throw New InvalidOperationException("'" & name & "' viewgroup metadata is absent")
        End If
        ' The Columns element is always written, even when empty, while Parameters appears only
        ' when the view has at least one parameter.
        writer.WriteAttributeString("Type", dv.RowType.FullName)
        writer.WriteStartElement("Columns")
        For Each c As DataViewColumn In dv.Columns.ViewList
            writer.WriteStartElement("Column")
            writer.WriteAttributeString("Name", c.Name)
            writer.WriteAttributeString("Caption", c.Caption)
            ' Only values that differ from the defaults are written. Source appears only when it
            ' differs from Name, Format only when it is not blank, Visible only as "false", and
            ' FooterSum only as "true". For example, a visible column named "Sum" with source
            ' "Sum" and no format produces just Name and Caption.
            If c.Source <> c.Name Then
                writer.WriteAttributeString("Source", c.Source)
            End If
            If Not String.IsNullOrWhiteSpace(c.Format) Then
                writer.WriteAttributeString("Format", c.Format)
            End If
            If Not c.Visible Then
                writer.WriteAttributeString("Visible", "false")
            End If
            If c.FooterSum Then
                writer.WriteAttributeString("FooterSum", "true")
            End If
            writer.WriteEndElement()
        Next
        writer.WriteEndElement()
        If dv.Parameters.Count > 0 Then
            writer.WriteStartElement("Parameters")
            For Each p As DataViewParameter In dv.Parameters.Values
                writer.WriteStartElement("Parameter")
                writer.WriteAttributeString("Name", p.Name)
                writer.WriteAttributeString("Caption", p.Caption)
                writer.WriteEndElement()
            Next
            writer.WriteEndElement()
        End If
    End Sub

    ''' <summary>
    ''' Central error sink. It clears any busy cursor, rolls back an open transaction, maps known
    ''' service and client exceptions to ASException, logs the rest when telemetry is on, and shows
    ''' the error window.
    ''' </summary>
    Public Sub ErrorHandler(ByVal ex As Exception)
        Dim IsFault As Boolean = False
        ' Without this reset, a wait cursor set by the failing operation would remain over the
        ' error dialog.
        If System.Windows.Input.Mouse.OverrideCursor IsNot Nothing Then System.Windows.Input.Mouse.OverrideCursor = Nothing

        If HostingEnvironment() IsNot Nothing Then
            Dim bos As BusinessObjectsServerBase = HostingEnvironment().BOS
            ' The rollback runs only for a logged-in session with an active transaction, so the
            ' error dialog is never shown while that transaction is still open.
            If bos IsNot Nothing AndAlso bos.IsLoggedIn AndAlso bos.ActiveTrans Then
                bos.RollBackTrans()
            End If
        End If

        If TypeOf ex Is FaultException Then
            Dim fa As FaultException = CType(ex, FaultException)
            If fa.Code IsNot Nothing _
                    AndAlso Not String.IsNullOrWhiteSpace(fa.Code.Name) Then
                ' Only the first character of the code name decides the mapping. For example,
                ' "3Validation" maps to an error message. A code starting with any other
                ' character, such as "4", leaves the original FaultException in place with IsFault
                ' False.
                Dim ResCode As String = Left(fa.Code.Name, 1)
                If ResCode.Inlist(Left(ServiceConsts.FaultInfoCode, 1), _
                                  Left(ServiceConsts.FaultWarningCode, 1), _
                                  Left(ServiceConsts.FaultErrorCode, 1)) Then
                    If ResCode = Left(ServiceConsts.FaultInfoCode, 1) Then
                        ex = New ASException(fa.Message, MessageBoxImage.Information)
                    ElseIf ResCode = Left(ServiceConsts.FaultErrorCode, 1) Then
                        ex = New ASException(fa.Message, MessageBoxImage.Error)
                    Else
                        ex = New ASException(fa.Message)
                    End If
                    IsFault = True
                End If
            End If
        ElseIf TypeOf ex Is EndpointNotFoundException Then
            ' Endpoint and schema failures are shown as warnings, with the resource text and the
            ' original message separated by a line of three dashes. IsFault is set for them as
            ' well.
            ex = New ASException(My.Resources.IBEndpointNotFound & ControlChars.NewLine & StrDup(3, "-") & ControlChars.NewLine & ex.Message, MessageBoxImage.Warning)
            IsFault = True
        ElseIf TypeOf ex Is Xml.Schema.XmlSchemaValidationException Then
            ex = New ASException(My.Resources.XmlSchemaValidationError & ControlChars.NewLine & StrDup(3, "-") & ControlChars.NewLine & ex.Message, MessageBoxImage.Warning)
            IsFault = True
        ElseIf TypeOf ex Is Cloud.Client.RESTException Then
            Dim rex As Cloud.Client.RESTException = CType(ex, Cloud.Client.RESTException)
            ' Only 4xx status codes are wrapped, for example 404 becomes an ASException while 500
            ' keeps the original exception, which is then logged.
            If rex.StatusCode >= 400 And rex.StatusCode < 500 Then
                ex = New ASException(ex.Message)
            End If
        ElseIf ex.GetType.FullName = "QuataVik.Cloud.AdminClient.RESTException" Then
            ' This exception type is matched by its full name, and StatusCode is read by
            ' reflection, so no compile-time reference to its assembly is needed. The same 4xx
            ' rule applies.
            Dim sc As Integer = CType(ex.GetType.InvokeMember("StatusCode", Reflection.BindingFlags.GetProperty, Nothing, ex, New Object() {}), Integer)
            If sc >= 400 And sc < 500 Then
                ex = New ASException(ex.Message)
            End If
        ElseIf (TypeOf ex Is B2BException) Then
            Dim b2bex As B2BException = CType(ex, B2BException)
            ' Only status 400 and 404 are wrapped; other B2B status codes keep the original
            ' exception.
            If b2bex.StatusCode = 400 OrElse b2bex.StatusCode = 404 Then
                ex = New ASException(ex.Message)
            End If
        ElseIf TypeOf ex Is ECRConnector.Utilities.ECRException Then
            ' An ErrCode of -1 keeps the original exception; any other code is wrapped as an
            ' ASException.
            If (CType(ex, ECRConnector.Utilities.ECRException).ErrCode <> -1) Then
                ex = New ASException(ex.Message)
            End If
        End If

        ' Because the mapped exceptions above are now ASException, they are not recorded; only
        ' unexpected exceptions reach the log, and only when the user participates.
        If IsParamParticipateCEIP() Then
            If Not TypeOf ex Is ASException AndAlso _
                Not TypeOf ex Is CancelDataPoviderException AndAlso _
                Not TypeOf ex Is DocumentPreviewException Then
                Log.RecordException(ex, "App.Errors", True)
            End If
        End If

        ' This exception type suppresses the dialog, but the rollback and logging above have still
        ' run. IsFault tells the window that the message came from the mappings above.
        If Not TypeOf ex Is SuppressErrorWindowException Then
            Dim wndWrn As New ErrorWindow(ex, IsFault)
            wndWrn.ShowDialog()
        End If

    End Sub
#Region "ResolveAssembly"
    Public Function ResolveAssembly(ByVal sender As Object, ByVal args As ResolveEventArgs) As Reflection.Assembly
        If args.Name.StartsWith("Newtonsoft.Json, Version=7.0.0.0") Then
            Return GetType(Newtonsoft.Json.JsonSerializer).Assembly
        Else
            Return Nothing
        End If
    End Function
#End Region
End Module
