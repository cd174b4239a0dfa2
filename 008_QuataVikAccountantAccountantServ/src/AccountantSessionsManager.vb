' Adapts the generic core session manager to BusinessObjectsServer: each server it builds has
' ServiceMode on, and core setup registers the Accountant system, Armenian localization,
' business-object resources and that assembly's version.
Imports QuataVik.Accountant.BusinessObjects

Public Class AccountantSessionsManager
	Inherits Core.Services.SessionsManager(Of BusinessObjectsServer)

	Public Overrides Function CreateBOS(ServerName As String) As BusinessObjectsServer
		Dim Server As BusinessObjectsServer
		Server = New BusinessObjectsServer(ServerName)
		Server.ServiceMode = True
		Return Server

	End Function

	Public Overrides Sub InitializeCore()
		Core.SettingsHelper.InitCore(Core.SystemTypes.Accountant, Core.Localizations.Armenia, "AccMaster60", BusinessObjects.Resources.Resources.ResourceManager, GetType(BusinessObjectsServer).Assembly.GetName().Version)
	End Sub
End Class
