' Lists user report templates from a UserReportTemplatesDataProvider and manages them. Add, edit
' and copy share one DialogWindow, and its validation handler writes the change inside a
' transaction; delete, import and export call the provider directly. Context functions on the
' focused row import an Excel file into the template, export it to a chosen file, or open its
' folder in Explorer. ShowEditDialog puts a numeric Mode in the dialog's Properties (1 new, 2
' copy, 3 edit), and DialogValidation picks the provider call from it. Rows marked IsSystem keep
' their caption read-only when edited and are not offered an import.
Imports System.IO
Imports System.Windows
Imports System.Windows.Input
Imports QuataVik.Core.Directories

Namespace Directories
	Public Class UserReportsTemplatesDataView
		Inherits DataView(Of TemplateRow, BusinessObjectsServerBase)

		Public Sub New()
			MyBase.New()
			' The provider works through the hosting environment's Bos, the same object that opens
			' and commits the transactions below.
			Me.DataProvider = New UserReportTemplatesDataProvider(Settings.hostingenvironment.Bos)
			
			With Me.Columns
				.Add("Name", My.Resources.Code)
				.Add("Caption", My.Resources.Name)
			End With
		End Sub

		Public Overrides Function Caption() As String
			Return Resources.UserReportTemplates
		End Function


		Public Overrides ReadOnly Property Name As String
			Get
				Return "UserReportTemplates"
			End Get
		End Property

		Public Overrides ReadOnly Property HelpID As String
			Get
				' The help topic depends on the system type, so the same view opens a different
				' help page in SeedSystem.
				If SettingsHelper.systemtype = SystemTypes.SeedSystem Then
					Return "Extensions"
				Else
					Return "AdminTools_PrintingTemplates"
				End If
			End Get
		End Property

		Public Overrides ReadOnly Property AllowAdd As Boolean
			Get
				Return True
			End Get
		End Property

		Public Overrides ReadOnly Property AllowEdit As Boolean
			Get
				Return True
			End Get
		End Property

		Public Overrides ReadOnly Property AllowView As Boolean
			Get
				Return True
			End Get
		End Property

		Public Overrides ReadOnly Property AllowDelete As Boolean
			Get
				Return True
			End Get
		End Property

		Public Overrides ReadOnly Property AllowCreateCopy As Boolean
			Get
				Return True
			End Get
		End Property

		''' <summary>
		''' With no user sort, the list is ordered by Name ascending.
		''' </summary>
		Protected Overrides Sub BeforeLoadData(ByVal dvp As DataViewPanel)


			With dvp
				If Not .IsSorted Then
					.ColumnSortOrder("Name") = DevExpress.Data.ColumnSortOrder.Ascending
				End If
			End With
		End Sub

		''' <summary>
		''' The context functions are rebuilt for the focused row; import is offered only for
		''' non-system templates, while export and explore are offered for every row.
		''' </summary>
		Protected Overrides Sub InitContextFunctions()
			If Settings.hostingenvironment.CurrentViewPanel IsNot Nothing Then
				Dim row As TemplateRow = CType(Settings.hostingenvironment.CurrentViewPanel.FocusedRow, TemplateRow)
				If row IsNot Nothing Then
                    If Not row.IsSystem Then
                        Settings.HostingEnvironment.currentviewpanel.AddContextFunction("ContextFunctions", "ImportTemplate", My.Resources.ImportFile, AddressOf ImportTemplate, "", "", True, True)
                    End If
                    Settings.HostingEnvironment.currentviewpanel.AddContextFunction("ContextFunctions", "ExportTemplate", My.Resources.ExportFile, AddressOf ExportTemplate, "", "", True, True)
                    Settings.HostingEnvironment.currentviewpanel.AddContextFunction("ContextFunctions", "ExploreFolder", My.Resources.ExploreFileFolder, AddressOf ExploreFolder, "", "", True, True)
                End If
			End If
		End Sub

		Protected Overrides ReadOnly Property DropDownSupported() As Boolean
			Get
				Return True
			End Get
		End Property

		''' <summary>
		''' Codes are limited to 20 characters, the same limit as the Name edit box in
		''' ShowEditDialog.
		''' </summary>
		Protected Overrides Function ValueMemberLength() As Short
			Return 20
		End Function

		Protected Overrides Function ValueMember(ByVal Index As Integer) As String
			Return Data.Item(Index).Name
		End Function

		Protected Overrides Function CommentMember(ByVal Index As Integer) As String
			Return Data.Item(Index).Caption
		End Function

		Public Overrides Sub Add()
			ShowEditDialog(DialogWindowMode.NewMode)
		End Sub

		Public Overrides Sub Edit()
			ShowEditDialog(DialogWindowMode.EditMode)
		End Sub

		''' <summary>
		''' A copy uses NewMode with forCreateCopy, so the caption is filled from the focused row
		''' and Name is left blank for a new code.
		''' </summary>
		Public Overrides Sub CreateCopy()
			ShowEditDialog(DialogWindowMode.NewMode, True)
		End Sub


		''' <summary>
		''' The template is first exported to a temporary file with the row's extension, and only
		''' Excel extensions are then opened through the shell; other valid extensions are written
		''' but not opened.
		''' </summary>
		Public Overrides Sub View()
			Dim row As TemplateRow = CType(Settings.hostingenvironment.currentviewpanel.FocusedRow, TemplateRow)
			If row IsNot Nothing AndAlso row.IsValidFileExtension Then
				Mouse.OverrideCursor = Cursors.Wait
				Dim provider As UserReportTemplatesDataProvider = DataProvider
				Dim tempFile As String = SettingsHelper.GetTempFileName(row.FileExtension, "")
				provider.ExportToFile(row.Name, tempFile)
				Select Case row.FileExtension
					Case ".xls", ".xlsx", ".xlsm"
						Process.Start(tempFile)
				End Select
				Mouse.OverrideCursor = Nothing
			End If
		End Sub

		Public Overrides Sub Delete()
			If Settings.hostingenvironment.CurrentViewPanel IsNot Nothing Then
				Dim row As TemplateRow = CType(Settings.hostingenvironment.CurrentViewPanel.FocusedRow, TemplateRow)
				If row IsNot Nothing Then
					Dim provider As UserReportTemplatesDataProvider = DataProvider
					If MessageBox.Show(String.Format(My.Resources.ConfRecordDel, row.Name), Settings.hostingenvironment.ApplicationName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
                        ' Deletion passes the row's TS along with its name, inside a transaction,
                        ' and the panel is refreshed afterwards.
                        Settings.hostingenvironment.bos.BeginTrans()
                        provider.Delete(row.Name, row.TS)
                        Settings.hostingenvironment.bos.CommitTrans()
                        Settings.hostingenvironment.currentviewpanel.Update(row.Name, True)
					End If
				End If
			End If
		End Sub

		Private Sub ShowEditDialog(ByVal mode As DialogWindowMode, Optional ByVal forCreateCopy As Boolean = False)
			Dim template As TemplateRow
			template = Nothing
			If Settings.hostingenvironment.CurrentViewPanel IsNot Nothing Then template = CType(Settings.hostingenvironment.CurrentViewPanel.FocusedRow, TemplateRow)

			Dim isSystem As Boolean
			isSystem = False
			' System status is read only for existing rows, so new templates and copies always
			' have an editable caption.
			If mode <> DialogWindowMode.NewMode AndAlso template IsNot Nothing Then
				isSystem = template.IsSystem
			End If


			Dim dialog As New DialogWindow(Nothing)

			dialog.Caption = Resources.UserReportTemplate
			dialog.Mode = mode
			dialog.HelpId = Me.HelpID
			Dim isReadOnly As Boolean
			' Name is editable only in NewMode, which also covers copies, because it identifies
			' the existing row in edit.
			isReadOnly = (mode = DialogWindowMode.EditMode OrElse mode = DialogWindowMode.ViewMode)
			dialog.AddStringControl("Name", Resources.Code, 20, True, False).IsReadOnly = isReadOnly
			Dim nameEdit As TextEditExt
			nameEdit = dialog.AddStringControl("Caption", Resources.Name, CShort(50), True, False)
			' Caption is read-only in view mode, and in edit mode for system templates.
			nameEdit.IsReadOnly = If(mode = DialogWindowMode.ViewMode, True, isSystem)

			If mode = DialogWindowMode.EditMode OrElse mode = DialogWindowMode.ViewMode OrElse forCreateCopy Then
				' A copy fills only the caption, so the user must enter a new code.
				If Not forCreateCopy Then dialog.Value("Name") = If(template Is Nothing, "", template.Name)
				dialog.Value("Caption") = If(template Is Nothing, "", template.Caption)
			End If

			' Mode values drive DialogValidation. For example, CreateCopy gives Mode 2 with Source
			' set to the focused template's name, and Edit gives Mode 3 with that row's TS.
			If mode = DialogWindowMode.NewMode Then
				If forCreateCopy Then
					dialog.Properties.Add("Mode", 2)
					dialog.Properties.Add("Source", If(template Is Nothing, "", template.Name))
				Else
					dialog.Properties.Add("Mode", 1)
				End If
			ElseIf mode = DialogWindowMode.EditMode Then
				If template IsNot Nothing Then
					dialog.Properties.Add("TS", template.TS)
				End If
				dialog.Properties.Add("Mode", 3)
				' In edit mode focus starts on Caption, since Name is read-only there.
				dialog.SetFocusOnActivation = nameEdit
			End If

			' Saving happens in this handler while the dialog is open, not after ShowDialog
			' returns.
			AddHandler dialog.WindowValidation, AddressOf DialogValidation

			dialog.ShowDialog()
		End Sub

		Private Sub DialogValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
			Try
				Dim provider As UserReportTemplatesDataProvider = DataProvider
				With dialog

					Dim name As String = CStr(.Value("Name")).Trim
					Dim caption As String = CStr(.Value("Caption")).Trim

					Settings.hostingenvironment.bos.BeginTrans()

					' Add and copy pass True as the third argument to add; edit passes the TS
					' captured when the dialog was built.
					Select Case CInt(dialog.Properties.Item("Mode"))
						Case 1
							provider.add(name, caption, True)
						Case 2
							' For a copy, the new template is created first and then the source
							' content is copied into it, within the same transaction.
							provider.add(name, caption, True)
							provider.copy(CStr(dialog.Properties("Source")), name)
						Case 3
							provider.edit(name, caption, CType(dialog.Properties("TS"), Byte()))
					End Select

                    Settings.hostingenvironment.bos.CommitTrans()

                    ' The panel is refreshed for the saved name after the commit.
                    If Settings.hostingenvironment.CurrentViewPanel IsNot Nothing Then Settings.hostingenvironment.CurrentViewPanel.update(name, True)
				End With

			Catch ex As Exception
                ' On any error the exception goes to the host handler and isValid=False keeps the
                ' dialog open; for add and copy focus moves to Name, which is read-only in edit.
                Settings.hostingenvironment.errorhandler(ex)
				args.isValid = False
				If CInt(dialog.Properties("Mode")) <> 3 Then
					args.SetFocusWhenInvalidSave = dialog.GetUIElement("Name")
				End If
			End Try
		End Sub

		Private Sub ImportTemplate()
			If Settings.hostingenvironment.CurrentViewPanel IsNot Nothing Then
				Dim row As TemplateRow = CType(Settings.hostingenvironment.CurrentViewPanel.FocusedRow, TemplateRow)
				If row IsNot Nothing Then
					Dim templateFile As String = ""
					Dim templateDir As String = ""
					Dim dialog As New Microsoft.Win32.OpenFileDialog

					' A row with a valid extension starts the dialog at its stored file; otherwise
					' the dialog starts in the templates home folder with no file name.
					If row.IsValidFileExtension Then
						templateFile = row.File
						templateDir = Path.GetDirectoryName(templateFile)

						' если путь в шаблоне не существует пробуем взять из папки Templates
						If Not File.Exists(templateFile) AndAlso Not Directory.Exists(templateDir) Then
							templateDir = GetTemplatesHomeDir()
							templateFile = templateDir & Path.DirectorySeparatorChar & Path.GetFileName(templateFile)
						End If

                        dialog.FileName = templateFile
                        dialog.InitialDirectory = templateDir
                    Else
                        templateDir = GetTemplatesHomeDir()
						dialog.InitialDirectory = templateDir
                    End If

                    dialog.Title = Resources.ImportFileSelection
                    dialog.DefaultExt = ".xlsx"
                    dialog.Filter = "Excel Workbooks|*.xls;*.xlsx;*.xlsm"
                    If dialog.ShowDialog() Then
                        templateFile = dialog.FileName
                        Dim provider As UserReportTemplatesDataProvider = DataProvider
                        Settings.hostingenvironment.bos.BeginTrans()
                        ' The chosen file is loaded into the template inside a transaction, and
                        ' the panel is refreshed afterwards.
                        provider.ImportFromFile(row.Name, templateFile)
                        Settings.hostingenvironment.bos.CommitTrans()
                        Settings.hostingenvironment.currentviewpanel.Update(row.Name, True)
                    End If
                End If
            End If
        End Sub

		''' <summary>
		''' Returns the Templates folder under the current working directory and creates it if
		''' needed; if creation throws, the working directory itself is used.
		''' </summary>
		Private Shared Function GetTemplatesHomeDir() As String

			Dim commonTemplatesDir As String = Environment.CurrentDirectory & Path.DirectorySeparatorChar & "Templates"
			If Not Directory.Exists(commonTemplatesDir) Then
				Try
					Directory.CreateDirectory(commonTemplatesDir)
				Catch ex As Exception
					commonTemplatesDir = Environment.CurrentDirectory
				End Try
			End If

			Return commonTemplatesDir
 
		End Function

		''' <summary>
		''' Lets the user pick a target and writes the template there through the provider, without
		''' a transaction.
		''' </summary>
		Private Sub ExportTemplate()
			Dim row As TemplateRow = CType(Settings.hostingenvironment.CurrentViewPanel.FocusedRow, TemplateRow)
			If row IsNot Nothing AndAlso row.IsValidFileExtension Then
				Dim templateFile As String = row.File
				Dim templateDir As String = Path.GetDirectoryName(templateFile)
				Dim dialog As New Microsoft.Win32.SaveFileDialog
				If Not File.Exists(templateFile) AndAlso Not Directory.Exists(templateDir) Then
					templateDir = GetTemplatesHomeDir()
					templateFile = templateDir & Path.DirectorySeparatorChar & Path.GetFileName(templateFile)
				End If
				dialog.FileName = templateFile
				dialog.InitialDirectory = templateDir
				dialog.Title = Resources.ExportFileSelection
				dialog.DefaultExt = ".xlsx"
				dialog.Filter = "Excel Workbooks|*.xls;*.xlsx;*.xlsm"
				If dialog.ShowDialog() Then
					templateFile = dialog.FileName
					Dim provider As UserReportTemplatesDataProvider = DataProvider
					provider.ExportToFile(row.Name, templateFile)
				End If
			End If
		End Sub


		''' <summary>
		''' Opens the template file's folder in Explorer; a missing file raises an ASException that
		''' names the path instead.
		''' </summary>
		Private Sub ExploreFolder()
			Dim row As TemplateRow = CType(Settings.hostingenvironment.CurrentViewPanel.FocusedRow, TemplateRow)
			If row IsNot Nothing AndAlso row.IsValidFileExtension Then
				Dim templateFile As String = row.File
				If Not File.Exists(templateFile) Then
					Throw New ASException(String.Format(Resources.FileDoesNotExist, templateFile))
				Else
					Dim templateDir As String = Path.GetDirectoryName(templateFile)
					Process.Start("explorer.exe", templateDir)
				End If
			End If
		End Sub

	End Class
End Namespace
