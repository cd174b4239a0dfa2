Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Core
Imports System.Windows

Class Application

    ''' <summary>
    ''' Core settings are loaded before MainWindow opens, and the UI thread takes the Georgian
    ''' culture that the converter's worker thread sets for itself.
    ''' </summary>
    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        SettingsHelper.InitCore(SystemTypes.Accountant, Localizations.Georgia, "AccMaster60", BusinessObjects.Resources.Resources.ResourceManager, GetType(BusinessObjectsServer).Assembly.GetName.Version)
        SettingsHelper.SetCurrentThreadCulture("KA-GE")
    End Sub

End Class
