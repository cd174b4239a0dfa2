' Lists stored metadata definitions: user scripts, AWP definitions, user reports, document
' extensions, and data-view extensions for one group, each as a DataView over a provider built on
' the business-objects server. Deleting, viewing and exporting all act on the row focused in
' Settings.HostingEnvironment.CurrentViewPanel, not on a row passed in, so they rely on that panel
' being the current one. The four classes that delete ask for confirmation, call the provider's
' Delete with the row's Name and TS, and then refresh the panel through Update. The XML actions go
' into the panel's context menu only while a row is focused. They load the whole definition and
' hand its XML document to MetaDataModule.ExportOrViewXMLDocToFile.
Imports System.Windows
Imports QuataVik.Core.MetaData

Namespace MetaData
	Public Class UserScriptsDefinitionsDataView
		Inherits DataView(Of UserScriptDefinitionRow, BusinessObjectsServerBase)

		Public Sub New()
			Me.DataProvider = New UserScriptsDefinitionsDataProvider(Settings.HostingEnvironment.BOS)
			With Columns
				.Add("Name", Resources.Code)
				.Add("Caption", Resources.Name)
				.AddSorting("Name", False)
			End With
		End Sub

		Public Overrides Function Caption() As String
			Return Resources.UserScriptsDefinitions
		End Function

		Public Overrides ReadOnly Property Name() As String
			Get
				Return "UserScriptsDefs"
			End Get
		End Property

		Public Overrides ReadOnly Property HelpID() As String
			Get
				' In SeedSystem every definition list opens the shared "Extensions" help
				' topic instead of its own.
				Return If(SettingsHelper.SystemType = SystemTypes.SeedSystem, "Extensions", "UserScriptsDefs")
			End Get
		End Property

		''' <summary>
		''' Deletion is offered under exactly the same condition as the inherited AllowOperation.
		''' </summary>
		Public Overrides ReadOnly Property AllowDelete() As Boolean
			Get
				Return AllowOperation
			End Get
		End Property

		''' <summary>
		''' Returns quietly when there is no current panel or no focused row. CType throws
		''' InvalidCastException if the focused row is of another row type.
		''' </summary>
		Public Overrides Sub Delete()
			If Settings.HostingEnvironment.CurrentViewPanel Is Nothing Then Exit Sub
			Dim definition As UserScriptDefinitionRow =
          CType(Settings.HostingEnvironment.CurrentViewPanel.FocusedRow, UserScriptDefinitionRow)
			If definition Is Nothing Then
				Exit Sub
			End If
			' The dialog's default button is No, so only an explicit Yes deletes; the TS sent with
			' the name is the one held by the focused row.
			If MessageBox.Show(String.Format(Resources.ConfUserScriptDel, definition.Name),
                  Settings.HostingEnvironment.ApplicationName, MessageBoxButton.YesNo, MessageBoxImage.Question,
                  MessageBoxResult.No) = MessageBoxResult.Yes Then
				CType(Me.DataProvider, UserScriptsDefinitionsDataProvider).Delete(definition.Name, definition.TS)
				' The panel is refreshed only after the provider call returns; if Delete throws,
				' Update is skipped.
				Settings.HostingEnvironment.CurrentViewPanel.Update(definition.Name, True)
			End If
		End Sub
	End Class

	Public Class AWPDefinitionsDataView
		Inherits DataView(Of AWPDefinitionRow, BusinessObjectsServerBase)

		Public Sub New(Optional isShowSystemColumn As Boolean = True)
			Me.DataProvider = New AWPDefinitionsDataProvider(Settings.HostingEnvironment.BOS)
			With Columns
				.Add("Name", Resources.Code)
				.Add("Caption", Resources.Name)
				.Add("System", Resources.System).Visible = isShowSystemColumn
				.AddSorting("Name", False)

			End With
		End Sub

		Public Overrides Function Caption() As String
			Return Resources.AWPDefinitions
		End Function

		Public Overrides ReadOnly Property Name() As String
			Get
				Return "AWPDefs"
			End Get
		End Property

		Public Overrides ReadOnly Property HelpID() As String
			Get
				Return If(SettingsHelper.SystemType = SystemTypes.SeedSystem, "Extensions", "AWPDefs")
			End Get
		End Property

		Public Overrides ReadOnly Property AllowDelete() As Boolean
			Get
				Return AllowOperation
			End Get
		End Property

		Public Overrides Sub Delete()
			If Settings.HostingEnvironment.CurrentViewPanel Is Nothing Then Exit Sub
			Dim definition As AWPDefinitionRow =
          CType(Settings.HostingEnvironment.CurrentViewPanel.FocusedRow, AWPDefinitionRow)
			If definition Is Nothing Then
				Exit Sub
			End If
			' System definitions raise ASException before any prompt, so the user is never asked
			' to confirm a delete that would be refused.
			If definition.System Then
				Throw New ASException(Resources.SystemAWPDefDeleteNotAllowed)
			End If
			If MessageBox.Show(String.Format(Resources.ConfAWPDel, definition.Name),
                  Settings.HostingEnvironment.ApplicationName, MessageBoxButton.YesNo, MessageBoxImage.Question,
                  MessageBoxResult.No) = MessageBoxResult.Yes Then
				CType(Me.DataProvider, AWPDefinitionsDataProvider).Delete(definition.Name, definition.TS)
				Settings.HostingEnvironment.CurrentViewPanel.Update(definition.Name, True)
			End If
		End Sub

		Protected Overrides Sub InitContextFunctions()
			If Settings.HostingEnvironment.CurrentViewPanel Is Nothing Then Return
			With Settings.HostingEnvironment.CurrentViewPanel
				If Not IsNothing(.FocusedRow) Then
					' Both actions share ExportOrViewToXML and differ only in the flag passed to
					' it. With no focused row, neither is added.
					.AddContextFunction("ContextFunctions", "ViewToXML", QuataVik.Core.Resources.View, AddressOf ViewToXMLAWP, "", "", False, True)
					.AddContextFunction("ContextFunctions", "ExportToXML", QuataVik.Core.Resources.ExportToXML, AddressOf ExportToXMLAWP, "", "", False, True)
				End If
			End With
		End Sub

		Private Sub ViewToXMLAWP()
			ExportOrViewToXML(False)
		End Sub

		Private Sub ExportToXMLAWP()
			ExportOrViewToXML(True)
		End Sub

		''' <summary>
		''' Loads the definition again by Name through AWPDefinition.LoadFromDB instead of using the
		''' grid row; a Nothing result ends the action without a message. IsExport True exports, and
		''' False, used by the View action, only shows the XML.
		''' </summary>
		Private Sub ExportOrViewToXML(IsExport As Boolean)
			Dim InnerVP As DataViewPanel = Settings.HostingEnvironment.CurrentViewPanel
			If IsNothing(InnerVP.FocusedRow) Then
				Return
			End If

			Dim DefRow As AWPDefinitionRow = DirectCast(InnerVP.FocusedRow, AWPDefinitionRow)
			If DefRow Is Nothing Then Return


			Dim ud As AWPDefinition = AWPDefinition.LoadFromDB(DefRow.Name, Settings.HostingEnvironment.BOS)


			If ud Is Nothing Then
				Return
			End If
			MetaDataModule.ExportOrViewXMLDocToFile(ud.StoreToXMLDocument(), IsExport)

		End Sub

		Protected Overrides ReadOnly Property DropDownSupported() As Boolean
			Get
				Return True
			End Get
		End Property

		''' <summary>
		''' The drop-down value is the Name, sized to 20 characters, and the comment is the Caption.
		''' </summary>
		Protected Overrides Function ValueMemberLength() As Short
			Return 20
		End Function

		Protected Overrides Function ValueMember(Index As Integer) As String
			Return Me.Data(Index).Name
		End Function

		Protected Overrides Function CommentMember(Index As Integer) As String
			Return Me.Data(Index).Caption
		End Function
	End Class

	Public Class UserReportsDefinitionsDataView
		Inherits DataView(Of UserReportDefinitionRow, BusinessObjectsServerBase)

		Public Sub New()
			Me.DataProvider = New UserReportsDefinitionsDataProvider(Settings.HostingEnvironment.BOS)
			With Columns
				.Add("DataProvider", Resources.DataSource)
				.Add("DataProviderName", Resources.DataSourceName)
				.Add("Name", Resources.Code)
				.Add("Caption", Resources.Name)
				.Add("System", Resources.System)
				.AddSorting("DataProvider", False)
				.AddSorting("Name", False)
			End With
		End Sub

		Public Overrides Function Caption() As String
			Return Resources.UserReportsDefinitions
		End Function

		Public Overrides ReadOnly Property Name() As String
			Get
				Return "UserReportsDefs"
			End Get
		End Property

		Public Overrides ReadOnly Property HelpID() As String
			Get
				Return If(SettingsHelper.SystemType = SystemTypes.SeedSystem, "Extensions", "UserReportsDefs")
			End Get
		End Property

		Public Overrides ReadOnly Property AllowDelete() As Boolean
			Get
				Return AllowOperation
			End Get
		End Property

		Public Overrides Sub Delete()
			If Settings.HostingEnvironment.CurrentViewPanel Is Nothing Then Exit Sub
			Dim definition As UserReportDefinitionRow =
					CType(Settings.HostingEnvironment.CurrentViewPanel.FocusedRow, UserReportDefinitionRow)
			If definition Is Nothing Then
				Exit Sub
			End If
			If definition.System Then
				Throw New ASException(Resources.SystemUserReportDefDeleteNotAllowed)
			End If
			If MessageBox.Show(String.Format(Resources.ConfUserReportDel, definition.Name),
														Settings.HostingEnvironment.ApplicationName, MessageBoxButton.YesNo, MessageBoxImage.Question,
														MessageBoxResult.No) = MessageBoxResult.Yes Then
				CType(Me.DataProvider, UserReportsDefinitionsDataProvider).Delete(definition.Name, definition.TS)
				Settings.HostingEnvironment.CurrentViewPanel.Update(definition.Name, True)
			End If
		End Sub

		Protected Overrides Sub InitContextFunctions()

			If Settings.HostingEnvironment.CurrentViewPanel Is Nothing Then Return
			With Settings.HostingEnvironment.CurrentViewPanel
				' Calculate is offered only when the focused row is a report definition and
				' AllowOperation is true; the XML actions need just a focused row.
				If Not IsNothing(CType(.FocusedRow, UserReportDefinitionRow)) AndAlso AllowOperation Then
					.AddContextFunction("ContextFunctions", "Calculate", Resources.CalculateReport,
					  AddressOf CalculateUserReport, "", "", False, True)
				End If
				If Not IsNothing(.FocusedRow) Then
					.AddContextFunction("ContextFunctions", "ViewToXML", QuataVik.Core.Resources.View, AddressOf ViewToXMLUserReport, "", "", False, True)
					.AddContextFunction("ContextFunctions", "ExportToXML", QuataVik.Core.Resources.ExportToXML, AddressOf ExportToXMLUserReport, "", "", False, True)
				End If
			End With

		End Sub

		Private Sub ViewToXMLUserReport()
			ExportOrViewToXML(False)
		End Sub

		Private Sub ExportToXMLUserReport()
			ExportOrViewToXML(True)
		End Sub

		Private Sub CalculateUserReport()
			' The current panel is saved before the report view is created. If creating or showing
			' it throws, CurrentViewPanel is set back to the definitions panel before ErrorHandler
			' reports the exception.
			Dim CurrTV As DataViewPanel = Settings.HostingEnvironment.CurrentViewPanel
			Try

				With Settings.HostingEnvironment.CurrentViewPanel
					If Not IsNothing(CType(.FocusedRow, UserReportDefinitionRow)) Then
						Dim DefRow As UserReportDefinitionRow = CType(.FocusedRow, UserReportDefinitionRow)
						If DefRow Is Nothing Then Exit Sub
						Dim View As New UserReportDataView(DefRow.Name, Settings.HostingEnvironment.BOS)
						View.Show(False, True)
					End If
				End With

			Catch ex As Exception
				Settings.HostingEnvironment.CurrentViewPanel = CurrTV
				Settings.HostingEnvironment.ErrorHandler(ex)
			End Try
		End Sub

		Private Sub ExportOrViewToXML(IsExport As Boolean)
			Dim InnerVP As DataViewPanel = Settings.HostingEnvironment.CurrentViewPanel
			If IsNothing(InnerVP.FocusedRow) Then
				Return
			End If

			Dim DefRow As UserReportDefinitionRow = DirectCast(InnerVP.FocusedRow, UserReportDefinitionRow)
			If DefRow Is Nothing Then Return


			' Reloads the report definition by Name from the server; when it returns Nothing,
			' nothing is viewed or exported.
			Dim ud As UserReportDefinition = UserReportDefinition.LoadFromDB(DefRow.Name,
					Settings.HostingEnvironment.BOS, True)

			If ud Is Nothing Then
				Return
			End If
			MetaDataModule.ExportOrViewXMLDocToFile(ud.StoreToXMLDocument(), IsExport)

		End Sub

	End Class

	Public Class DocumentsExtensionsDataView
		Inherits DataView(Of DocumentExtensionRow, BusinessObjectsServerBase)

		Public Sub New()
			Me.DataProvider = New DocumentsExtensionsDataProvider(Settings.HostingEnvironment.BOS)
			With Columns
				.Add("Name", Resources.Code)
				.Add("Caption", Resources.Name)
				.AddSorting("Name", False)
			End With

		End Sub

		Public Overrides Function Caption() As String
			Return Resources.DocumentsExtensions
		End Function

		Public Overrides ReadOnly Property Name() As String
			Get
				Return "DocumentsExts"
			End Get
		End Property

		Public Overrides ReadOnly Property HelpID() As String
			Get
				Return If(SettingsHelper.SystemType = SystemTypes.SeedSystem, "Extensions", "DocumentsExts")
			End Get
		End Property

		Public Overrides ReadOnly Property AllowDelete() As Boolean
			Get
				Return AllowOperation
			End Get
		End Property

		Public Overrides Sub Delete()
			If Settings.HostingEnvironment.CurrentViewPanel Is Nothing Then Exit Sub
			Dim definition As DocumentExtensionRow =
					CType(Settings.HostingEnvironment.CurrentViewPanel.FocusedRow, DocumentExtensionRow)
			If definition Is Nothing Then
				Exit Sub
			End If
			If MessageBox.Show(String.Format(Resources.ConfRecordDel, definition.Name),
														Settings.HostingEnvironment.ApplicationName, MessageBoxButton.YesNo, MessageBoxImage.Question,
														MessageBoxResult.No) = MessageBoxResult.Yes Then
				CType(Me.DataProvider, DocumentsExtensionsDataProvider).Delete(definition.Name, definition.TS)
				Settings.HostingEnvironment.CurrentViewPanel.Update(definition.Name, True)
			End If
		End Sub

		Protected Overrides Sub InitContextFunctions()
			If Settings.HostingEnvironment.CurrentViewPanel Is Nothing Then Return
			With Settings.HostingEnvironment.CurrentViewPanel
				If Not IsNothing(.FocusedRow) Then
					.AddContextFunction("ContextFunctions", "ViewToXML", QuataVik.Core.Resources.View, AddressOf ViewToXMLDocExts, "", "", False, True)
					.AddContextFunction("ContextFunctions", "ExportToXML", QuataVik.Core.Resources.ExportToXML, AddressOf ExportToXMLDocExts, "", "", False, True)
				End If
			End With
		End Sub

		Private Sub ViewToXMLDocExts()
			ExportOrViewToXML(False)
		End Sub

		Private Sub ExportToXMLDocExts()
			ExportOrViewToXML(True)
		End Sub

		Private Sub ExportOrViewToXML(IsExport As Boolean)
			Dim InnerVP As DataViewPanel = Settings.HostingEnvironment.CurrentViewPanel
			If IsNothing(InnerVP.FocusedRow) Then
				Return
			End If

			Dim DefRow As DocumentExtensionRow = DirectCast(InnerVP.FocusedRow, DocumentExtensionRow)
			If DefRow Is Nothing Then Return


			' Unlike the other XML actions, this definition comes from the server's MetaDataInfo
			' lookup instead of a LoadFromDB call.
			Dim ud As DocumentExtensionDefinition = Settings.HostingEnvironment.BOS.MetaDataInfo.GetDocumentExtensionDefinition(DefRow.Name)


			If ud Is Nothing Then
				Return
			End If
			MetaDataModule.ExportOrViewXMLDocToFile(ud.StoreToXMLDocument(), IsExport)
		End Sub
	End Class

	Public Class DataViewsExtensionsByGroupDataView
		Inherits DataView(Of DataViewExtensionByGroupRow, BusinessObjectsServerBase)
		''' <summary>
		''' The group itself, or, when the group's header view is excluded, the first definition
		''' code for the group, or an empty string if the group has none. It is set only in the
		''' constructor.
		''' </summary>
		Private mDefaultDataViewCode As String

		Public Sub New(group As String, Optional isExceptHeaderGroup As Boolean = False,
									 Optional isDefinedExceptHeaderGroupParameter As Boolean = False)
			mDefaultDataViewCode = group
			' The settings handler is asked only when both flags are False. Passing
			' isDefinedExceptHeaderGroupParameter True makes the caller's isExceptHeaderGroup
			' count as given, even when it is False.
			If Not isExceptHeaderGroup AndAlso Not isDefinedExceptHeaderGroupParameter Then
				Dim DefaultViewEnabled As Boolean = True
				' If no handler is registered for the group, DefaultViewEnabled stays True and the
				' header group is kept.
				Dim dataViewSettingsHandler As IDataViewSettingsHandler = Settings.HostingEnvironment().BOS().MetaDataInfo.DataViewSettingsHandler(group)
				If dataViewSettingsHandler IsNot Nothing Then
					' The handler is given the server before its DefaultViewEnabled is read.
					dataViewSettingsHandler.SetBOS(Settings.HostingEnvironment.BOS)
					DefaultViewEnabled = dataViewSettingsHandler.DefaultViewEnabled
				End If
				' For example, a handler reporting DefaultViewEnabled False turns
				' isExceptHeaderGroup True. The default code then becomes the first code that
				' GetDataViewDefinitions returns for the group.
				isExceptHeaderGroup = Not DefaultViewEnabled
			End If
			If isExceptHeaderGroup Then
				mDefaultDataViewCode = ""
				' An empty result leaves the default code as the empty string set just above.
				Dim allFormDataViewCodes As List(Of String) = Settings.HostingEnvironment().BOS().CSBase().GetDataViewDefinitions(group)
				If allFormDataViewCodes.Count > 0 Then
					mDefaultDataViewCode = allFormDataViewCodes(0)
				End If
			End If

			' The provider gets the final isExceptHeaderGroup, so the rows listed and
			' DefaultDataViewCode follow the same decision.
			Me.DataProvider = New DataViewsExtensionsByGroupDataProvider(Settings.HostingEnvironment.BOS, group, isExceptHeaderGroup)
			With Columns
				.Add("Name", Resources.Code)
				.Add("Caption", Resources.Name)
				.AddSorting("Name", False)
			End With
		End Sub

		Public Overrides Function Caption() As String
			Return Resources.DataViewsExtensions
		End Function

		Public Overrides ReadOnly Property Name() As String
			Get
				Return "DataViewsExtsByGroup"
			End Get
		End Property

		Public Overrides ReadOnly Property HelpID() As String
			Get
				Return "DataViewsExtsByGroup"
			End Get
		End Property

		Public ReadOnly Property DefaultDataViewCode As String
			Get
				Return mDefaultDataViewCode
			End Get
		End Property

		Protected Overrides ReadOnly Property DropDownSupported() As Boolean
			Get
				Return True
			End Get
		End Property

		Protected Overrides Function ValueMemberLength() As Short
			Return 20
		End Function

		''' <summary>
		''' The drop-down value is the definition Name, sized to 20 characters, and the comment is
		''' its Caption.
		''' </summary>
		Protected Overrides Function ValueMember(Index As Integer) As String
			Return Me.Data(Index).Name
		End Function

		Protected Overrides Function CommentMember(Index As Integer) As String
			Return Me.Data(Index).Caption
		End Function
	End Class

End Namespace
