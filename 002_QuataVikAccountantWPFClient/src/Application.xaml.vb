' Starts the accounting client and handles its whole-application events: startup, unhandled
' UI-thread exceptions and exit. Startup initializes core settings, shows a splash screen, sets
' the thread culture and creates the shared BOS server from the configured server name. It then
' applies the configured theme, font family and font size. Exception handling either reports
' through Settings or shows a message and shuts down, and exit ends the Settings logging session.
' Two handlers expand or collapse the top-level items of the active navigator group and share one
' first-activation flag.
Imports System.Windows
Imports System.Windows.Controls
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Core.UI.Navigation
Imports QuataVik.Accountant.BusinessObjects

Class Application

    Private Sub Application_DispatcherUnhandledException(ByVal sender As Object, ByVal e As System.Windows.Threading.DispatcherUnhandledExceptionEventArgs) Handles Me.DispatcherUnhandledException
        ' With participation on, the exception goes to the reporting dialog, and any result other
        ' than OK ends the application; otherwise it keeps running because Handled is set.
        If Settings.IsParamParticipateCEIP() Then
            If Settings.Gibraltar_Agent_Log_ReportException(e.Exception) <> System.Windows.Forms.DialogResult.OK Then
                Me.Shutdown()
            End If
            e.Handled = True
        Else
            ' Without participation, every unhandled exception is shown as a message and then ends
            ' the application.
            DevExpress.Xpf.Core.DXMessageBox.Show(Settings.GetMessageFromException(e.Exception))
            Me.Shutdown()
            e.Handled = True
        End If
    End Sub

    Private Sub Application_Exit(ByVal sender As Object, ByVal e As System.Windows.ExitEventArgs) Handles Me.Exit
        Settings.Gibraltar_Agent_Log_EndSession()
    End Sub

    Private Sub Application_Startup(ByVal sender As Object, ByVal e As System.Windows.StartupEventArgs) Handles Me.Startup
        ' Core settings are initialized first, before the culture, server and theme steps below
        ' read from Settings and SettingsHelper.
        SettingsHelper.InitCore(SystemTypes.Accountant, Localizations.Armenia, "AccMaster60", QuataVik.Accountant.BusinessObjects.Resources.Resources.ResourceManager, GetType(BusinessObjectsServer).Assembly.GetName.Version)
        DevExpress.Xpf.Core.DXSplashScreen.Show(Of SplashScreenWindow)()

        DevExpress.Xpf.Core.DXSplashScreen.SetState("")
        SettingsHelper.SetCurrentThreadCulture(Settings.GetCurrentCultureName(False))

        Settings.InitCore(System.Reflection.Assembly.GetExecutingAssembly)
        Dim serverName = SettingsHelper.GetConfigValue("ServerName")
        ' BOS is shared state; code such as XtraReport2.ReportTest reads its parameters, so it
        ' must be assigned before those run.
        BOS = New BusinessObjectsServer(serverName)

        DevExpress.Xpf.Bars.BarManager.CheckBarItemNames = False
        DevExpress.Xpf.Core.DXSplashScreen.SetState(String.Format("{0} ({1})", QuataVik.Core.Resources.Connected, serverName))

        Try
            DevExpress.Xpf.Core.ApplicationThemeHelper.ApplicationThemeName = Settings.GetApplicationTheme(False)

            ' The font family is overridden only when a non-blank name is configured; blank keeps
            ' the WPF default.
            If String.IsNullOrWhiteSpace(Settings.GetFontFamily(False)) = False Then
                Dim SystemFont = New System.Windows.Media.FontFamily(Settings.GetFontFamily(False))
                If SystemFont IsNot Nothing Then
                    ' Overriding metadata on TextBlock and TextElement changes the default for
                    ' every such element in the process; WPF rejects a second override for the
                    ' same type, so this must run once per process.
                    System.Windows.Documents.TextElement.FontFamilyProperty _
                        .OverrideMetadata(GetType(System.Windows.Controls.TextBlock),
                                          New FrameworkPropertyMetadata(SystemFont))
                    System.Windows.Controls.TextBlock.FontFamilyProperty _
                        .OverrideMetadata(GetType(System.Windows.Documents.TextElement),
                                          New FrameworkPropertyMetadata(SystemFont))
                End If
            End If

            ' The size is overridden unconditionally; any exception here or above goes to
            ' Settings.ErrorHandler, and startup continues with whatever was already applied.
            Dim size As Double = Settings.GetFontSize(False)
            System.Windows.Documents.TextElement.FontSizeProperty _
                .OverrideMetadata(GetType(System.Windows.Controls.TextBlock), New FrameworkPropertyMetadata(size))

            System.Windows.Controls.TextBlock.FontSizeProperty _
                .OverrideMetadata(GetType(System.Windows.Documents.TextElement), New FrameworkPropertyMetadata(size))
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    Private Sub ExpandCurrentGroup(sender As Object, e As RoutedEventArgs)
        ' The first activation only clears the flag and expands nothing.
        If bFirstActivation Then
            bFirstActivation = False
            Return
        End If

        ' Only top-level TreeViewItems are touched, and the cast fails if the active group's
        ' content is not a TreeView.
        Dim tree = DirectCast(NavigatorPanel.NavPanel.navBar.ActiveGroup.Content, TreeView)
        For Each treeItem As TreeViewItem In tree.Items
            treeItem.IsExpanded = True
        Next
    End Sub

    Private Sub CollapseCurrentGroup(sender As Object, e As RoutedEventArgs)
        ' Unlike the expand handler, this clears the flag and still collapses, so a later expand
        ' always takes effect.
        If bFirstActivation Then
            bFirstActivation = False
        End If

        Dim tree = DirectCast(NavigatorPanel.NavPanel.navBar.ActiveGroup.Content, TreeView)
        For Each treeItem As TreeViewItem In tree.Items
            treeItem.IsExpanded = False
        Next
    End Sub

    ''' <summary>
    ''' Shared by both handlers; starts True so exactly one expand call is skipped unless a collapse
    ''' runs first.
    ''' </summary>
    Private Property bFirstActivation As Boolean = True

End Class
