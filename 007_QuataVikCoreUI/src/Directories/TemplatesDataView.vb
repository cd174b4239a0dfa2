' Lists print templates in a grid and manages them through a dialog and context-menu actions.
' TemplatesDataView gets each row to act on from the current view panel's focused row. It moves
' template content between its TemplatesDataProvider and files on disk: it exports to a temporary
' file to view or design a template, imports from a chosen file, and converts .repx layouts to
' XML. Every write is wrapped in BeginTrans/CommitTrans and then followed by a panel Update with
' the template name so the grid refreshes. PrintFormTypes is loaded once and translates between a
' template's DocType byte and the code shown in the dialog's drop-down. PrintTemplatesDataView is
' a simpler list view over a supplied list of PrintTemplate objects.
Imports System.IO
Imports System.Windows
Imports System.Windows.Input
Imports DevExpress.XtraReports.UI
Imports QuataVik.Core.UI.DirectoriesInner
Imports QuataVik.Core.Directories
Imports QuataVik.Core.DirectoriesInner

Namespace Directories

	''' <summary>
	''' Grid view over TemplateRow records with full add/edit/copy/view/delete support, plus per-row
	''' context functions that depend on the row's system flag and file extension.
	''' </summary>
	Public Class TemplatesDataView
        Inherits DataView(Of TemplateRow, BusinessObjectsServerBase)

        ''' <summary>
        ''' Filled once in the constructor and never reloaded, so print form types added later are
        ''' not seen until the view is recreated. Each row pairs a numeric fType with a display
        ''' fCode; ShowEditDialog maps fType to fCode and DialogValidation maps it back.
        ''' </summary>
        Private PrintFormTypes As List(Of PrintTemplatesTypesRow)

        Public Sub New(ByVal DocType As Byte)
            ' DocType and the "D" argument are passed to the provider unchanged; this class does
            ' not read them again.
            DataProvider = New TemplatesDataProvider(Settings.HostingEnvironment.BOS(), DocType, "D")

            PrintFormTypes = CType(Settings.HostingEnvironment.BOS.GetPrintTemplatesTypesDataProvider, DataProviderBase(Of PrintTemplatesTypesRow, BusinessObjectsServerBase)).Execute(Nothing)

            ' Columns are added in display order, and NameOf keeps the keys tied to the
            ' ITemplateRow property names if those are renamed.
            With Columns
                .Add(NameOf(ITemplateRow.Name), Resources.Code)
                .Add(NameOf(ITemplateRow.Caption), Resources.Name)
                .Add(NameOf(ITemplateRow.FileTypeName), Resources.PrintTemplateType)
                .Add(NameOf(ITemplateRow.DocTypeName), Resources.DocumentType)
                .Add(NameOf(ITemplateRow.Enabled), Resources.TemplateEnabled)
                .Add(NameOf(ITemplateRow.IsSystem), Resources.System)
            End With
        End Sub

        Public Overrides Function Caption() As String
            Return Resources.PrintTemplates
        End Function

        Public Overrides ReadOnly Property Name As String
            Get
                Return "Templates"
            End Get
        End Property

        Public Overrides ReadOnly Property HelpID() As String
            Get
                Return "AdminTools_PrintingTemplates"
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

        Protected Overrides Sub BeforeLoadData(dvp As DataViewPanel)
            ' The default ascending sort by Name is applied only when the panel has no sort yet,
            ' so a sort the user chose survives reloads.
            If Not dvp.IsSorted Then
                dvp.ColumnSortOrder(NameOf(ITemplateRow.Name)) = DevExpress.Data.ColumnSortOrder.Ascending
            End If
        End Sub

        ''' <summary>
        ''' Инициализации элементов контекстного меню табличного представления
        ''' </summary>
        Protected Overrides Sub InitContextFunctions()
            ' The menu is rebuilt for the focused row; nothing is added when there is no panel or
            ' no focused row.
            If Settings.HostingEnvironment().CurrentViewPanel Is Nothing Then Return

            Dim template As TemplateRow = CType(Settings.HostingEnvironment().CurrentViewPanel.FocusedRow, TemplateRow)

            If template Is Nothing Then Return

            ' System templates cannot have their content replaced from a file, so Import is
            ' offered only for non-system rows.
            If Not template.IsSystem Then
                Settings.HostingEnvironment().CurrentViewPanel.AddContextFunction("ContextFunctions", "ImportTemplate", Resources.ImportFile, AddressOf ImportTemplate)
            End If

            ' Export and Explore need a valid extension. The designer is offered only for
            ' .repx/.xml, and conversion only for .repx. For example, a non-system .xlsx row gets
            ' Import, Export and Explore, but not the designer or Convert.
            If template.IsValidFileExtension Then
                Settings.HostingEnvironment().CurrentViewPanel.AddContextFunction("ContextFunctions", "ExportTemplate", Resources.ExportFile, AddressOf ExportTemplate)
                Settings.HostingEnvironment().CurrentViewPanel.AddContextFunction("ContextFunctions", "ExploreFolder", Resources.ExploreFileFolder, AddressOf ExploreFolder)

                If template.FileExtension = ".repx" OrElse template.FileExtension = ".xml" Then
                    Settings.HostingEnvironment().CurrentViewPanel().AddContextFunction("ContextFunctions", "OpenPrintTemplateDesigner", Resources.EditPrintTemplate, AddressOf OpenPrintTemplateDesigner)
                    If template.FileExtension = ".repx" Then
                        Settings.HostingEnvironment().CurrentViewPanel().AddContextFunction("ContextFunctions", "ConvertToXml", Resources.ConvertToXML, AddressOf ConvertRepxToXML)
                    End If
                End If
            End If
        End Sub

        Protected Overrides ReadOnly Property DropDownSupported As Boolean
            Get
                Return True
            End Get
        End Property

        Protected Overrides Function ValueMemberLength() As Short
            ' Matches the 20-character limit of the Name field in the edit dialog.
            Return 20
        End Function

        Protected Overrides Function ValueMember(ByVal Index As Integer) As String
            ' In drop-down use, the stored value is the template Name (code) and the caption is
            ' shown as the comment.
            Return Data(Index).Name
        End Function

        Protected Overrides Function CommentMember(ByVal Index As Integer) As String
            Return Data(Index).Caption

        End Function

        Public Overrides Sub Add()
            ' Add, Edit and CreateCopy all go through ShowEditDialog; a copy is NewMode with
            ' forCreateCopy set.
            ShowEditDialog(DialogWindowMode.NewMode)
        End Sub

        Public Overrides Sub Edit()
            ShowEditDialog(DialogWindowMode.EditMode)
        End Sub

        Public Overrides Sub CreateCopy()
            ShowEditDialog(DialogWindowMode.NewMode, True)
        End Sub

        Public Overrides Sub View()
            ' The stored content is exported to a temporary file with the template's own
            ' extension, because both the report engine and the shell need a real file to open.
            Dim template As TemplateRow = CType(Settings.HostingEnvironment().CurrentViewPanel.FocusedRow, TemplateRow)

            If template Is Nothing OrElse Not template.IsValidFileExtension Then Return

            Mouse.OverrideCursor = Cursors.Wait
            Dim fileName As String = SettingsHelper.GetTempFileName(template.FileExtension)

            CType(DataProvider, TemplatesDataProvider).ExportToFile(template.Name, fileName)

            ' Loading, initialising for the document type and building the document are inside the
            ' try block, so any of these failures becomes an InvalidFileFormat ASException and the
            ' original exception is dropped. The preview call sits outside the try and its errors
            ' pass through unchanged.
            Select Case template.FileExtension
                Case ".repx", ".xml"
                    Dim rt As New XtraReportTemplate

                    Try
                        If template.FileExtension = ".repx" Then
                            rt.LoadLayout(fileName)
                        Else
                            rt.LoadLayoutFromXml(fileName)
                        End If

                        rt.InitByDocumentType(Settings.HostingEnvironment().DocumentPrint(template.DocType), Nothing)
                        rt.CreateDocument()
                    Catch
                        Throw New ASException(Resources.InvalidFileFormat)
                    End Try

                    rt.ShowPreview()
                Case ".doc", ".xls", ".docx", ".xlsx", ".xlsm", ".docm"
                    ' Office files are handed to Process.Start with just the path, so the shell
                    ' opens them in the associated application. Other extensions are exported but
                    ' not opened.
                    Process.Start(fileName)
            End Select

            Mouse.OverrideCursor = Nothing
        End Sub

        Public Overrides Sub Delete()
            ' Delete checks the system flag before asking for confirmation, so no prompt appears
            ' for a system template.
            If Settings.HostingEnvironment().CurrentViewPanel Is Nothing Then Return

            Dim dto As TemplateRow = CType(Settings.HostingEnvironment().CurrentViewPanel.FocusedRow, TemplateRow)

            If dto Is Nothing Then Return

            Dim provider As TemplatesDataProvider = CType(DataProvider, TemplatesDataProvider)

            If dto.IsSystem Then 'Системный шаблон не может быть удалён.
                Throw New ASException(Resources.SystemTemplateDeleteNotAllowed)
            End If

            ' The confirmation defaults to No; only an explicit Yes deletes the record and
            ' refreshes the panel.
            If MessageBox.Show(String.Format(Resources.ConfRecordDel, dto.Name), Settings.HostingEnvironment().ApplicationName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
                Settings.HostingEnvironment.BOS().BeginTrans()
                ' The row's TS value, as loaded in the grid, is passed together with the name.
                provider.Delete(dto.Name, dto.TS)
                Settings.HostingEnvironment.BOS().CommitTrans()

                Settings.HostingEnvironment().CurrentViewPanel.Update(dto.Name)
            End If

        End Sub

        ''' <summary>
        ''' Отображение диалога редактирования
        ''' </summary>
        ''' <param name="mode">Режим отображения диалога.</param>
        ''' <param name="forCreateCopy">True - диалог отображается в режиме создания копии, False - нет</param>
        Private Sub ShowEditDialog(ByVal mode As DialogWindowMode, Optional ByVal forCreateCopy As Boolean = False)
            ' The template stays Nothing when there is no panel; every later use of it is guarded.
            Dim template As TemplateRow = Nothing
            If Settings.HostingEnvironment().CurrentViewPanel IsNot Nothing Then
                template = CType(Settings.HostingEnvironment().CurrentViewPanel.FocusedRow, TemplateRow)
            End If

            ' The system flag only matters outside NewMode, so new and copy dialogs are fully
            ' editable even if the focused row is a system template.
            Dim isSystem As Boolean = False
            If mode <> DialogWindowMode.NewMode AndAlso template IsNot Nothing Then
                isSystem = template.IsSystem
            End If

            Dim dw As New DialogWindow(Nothing) With {
                .Caption = Resources.PrintTemplate,
                .Mode = mode,
                .HelpId = HelpID
                }

            Dim nameEdit As TextEditExt = dw.AddStringControl(NameOf(TemplateRow.Name), Resources.Code, 20)
            Dim captionEdit As TextEditExt = dw.AddStringControl(NameOf(TemplateRow.Caption), Resources.Name, 50)

            ' Name is the key, so it is editable only when creating, including copies. Caption and
            ' document type are locked in view mode and for system templates; Enabled is locked
            ' only in view mode.
            nameEdit.IsReadOnly = mode = DialogWindowMode.EditMode OrElse mode = DialogWindowMode.ViewMode
            captionEdit.IsReadOnly = If(mode = DialogWindowMode.ViewMode, True, isSystem)

            dw.AddDropDownControl(NameOf(TemplateRow.DocType), Resources.DocumentType, New PrintTemplatesTypesDataView, False, False, False, True).IsReadOnly = If(mode = DialogWindowMode.ViewMode, True, isSystem)

            dw.AddBooleanControl(NameOf(TemplateRow.Enabled), Resources.TemplateEnabled).IsReadOnly = (mode = DialogWindowMode.ViewMode)


            ' For a copy, Name is left empty so the user must enter a new code, while Caption and
            ' document type come from the source row and Enabled is forced to True.
            If mode = DialogWindowMode.EditMode OrElse mode = DialogWindowMode.ViewMode OrElse forCreateCopy Then 'Если изменение, то необходимо заполнить артикул, наименование, разрешение на использование и тип шаблона
                If Not forCreateCopy Then dw.Value(NameOf(TemplateRow.Name)) = If(template Is Nothing, "", template.Name)

                dw.Value(NameOf(TemplateRow.Caption)) = If(template Is Nothing, "", template.Caption)
                dw.Value(NameOf(TemplateRow.Enabled)) = If(forCreateCopy OrElse (template IsNot Nothing AndAlso template.Enabled), True, False)

                ' The field defaults to empty and is replaced by the fCode of the first
                ' PrintFormTypes row whose fType equals DocType. For example, DocType 4 with a row
                ' of fType 4 shows that row's code; if no row matches, the field stays empty and
                ' validation turns it back into 0.
                dw.Value(NameOf(TemplateRow.DocType)) = String.Empty

                If template IsNot Nothing AndAlso template.DocType <> 0 Then

                    For Each printFormType In PrintFormTypes
                        If printFormType.fType = template.DocType Then
                            dw.Value(NameOf(TemplateRow.DocType)) = printFormType.fCode
                            Exit For
                        End If
                    Next
                End If

            Else
                ' A plain new template starts with every field empty except Enabled, which is
                ' True.
                dw.Value(NameOf(TemplateRow.Enabled)) = True
            End If

            ' Properties carry what DialogValidation needs: Mode 1 = new, 2 = copy, 3 = edit, the
            ' source name for a copy, and the row's TS for an edit.
            If mode = DialogWindowMode.NewMode Then
                If forCreateCopy Then
                    dw.Properties.Add("Mode", 2)
                    dw.Properties.Add(NameOf(PrintTemplate.Source), If(template Is Nothing, "", template.Name))
                Else
                    dw.Properties.Add("Mode", 1)
                End If
            ElseIf mode = DialogWindowMode.EditMode Then
                If template IsNot Nothing Then
                    dw.Properties.Add("TS", template.TS)
                End If
                dw.Properties.Add("Mode", 3)
                ' In edit mode, focus starts on Caption because Name is read-only there.
                dw.SetFocusOnActivation = captionEdit
            End If

            ' The writes happen in DialogValidation when the user saves, not after ShowDialog
            ' returns.
            AddHandler dw.WindowValidation, AddressOf DialogValidation
            dw.ShowDialog()
        End Sub

        Private Sub DialogValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
            Try
                Dim provider As TemplatesDataProvider = CType(DataProvider, TemplatesDataProvider)
                With dialog
                    ' Name and Caption are trimmed before saving, so surrounding spaces never
                    ' reach the provider.
                    Dim templateName As String = CStr(.Value(NameOf(TemplateRow.Name))).Trim()
                    Dim templateCaption As String = CStr(.Value(NameOf(TemplateRow.Caption))).Trim()
                    Dim enabled As Boolean = CBool(.Value(NameOf(TemplateRow.Enabled)))

                    Dim mdt As String = CStr(.Value(NameOf(TemplateRow.DocType)))
                    ' A blank selection, or a code with no matching PrintFormTypes row, saves
                    ' DocType as 0.
                    Dim docType As Byte = 0
                    If String.IsNullOrWhiteSpace(mdt) Then
                        docType = 0
                    Else
                        For Each printFormType In PrintFormTypes
                            If printFormType.fCode = mdt Then
                                docType = printFormType.fType
                                Exit For
                            End If
                        Next
                    End If

                    Settings.HostingEnvironment.BOS.BeginTrans()
                    ' Every branch runs between one BeginTrans and one CommitTrans. For a copy,
                    ' Add is called before Copy, which receives the source name stored in
                    ' Properties and the new name.
                    Select Case CType(.Properties("Mode"), Integer)
                        Case 1 'NewMode
                            provider.Add(templateName, templateCaption, enabled, False, docType)
                        Case 2 'NewModeCreateCopy
                            provider.Add(templateName, templateCaption, enabled, False, docType)
                            provider.Copy(CStr(.Properties(NameOf(PrintTemplate.Source))), templateName)
                        Case 3 'EditMode
                            provider.Edit(templateName, templateCaption, enabled, docType, CType(.Properties("TS"), Byte()))
                    End Select
                    Settings.HostingEnvironment.BOS.CommitTrans()


                    ' The new or edited name is passed to Update so the panel refreshes around
                    ' that record.
                    If Settings.HostingEnvironment().CurrentViewPanel IsNot Nothing Then
                        Settings.HostingEnvironment().CurrentViewPanel.Update(templateName)
                    End If
                End With

            Catch ex As Exception
                ' Any failure is reported through ErrorHandler, and isValid = False keeps the
                ' dialog open. Focus moves to Name except in edit mode (3), where Name is
                ' read-only.
                Settings.HostingEnvironment().ErrorHandler(ex)
                args.isValid = False
                If CInt(dialog.Properties("Mode")) <> 3 Then
                    args.SetFocusWhenInvalidSave = dialog.GetUIElement(NameOf(TemplateRow.Name))
                End If
            End Try

        End Sub

        ''' <summary>
        ''' Imports a file into the focused template. When the template has a valid extension, the
        ''' dialog starts at its current file path.
        ''' </summary>
        Private Sub ImportTemplate()
            If Settings.HostingEnvironment().CurrentViewPanel Is Nothing Then Return

            Dim template As TemplateRow = CType(Settings.HostingEnvironment().CurrentViewPanel.FocusedRow, TemplateRow)
            If template Is Nothing Then Return

            Dim importFileName As String = ""
            Dim initialDirectory As String = ""

            Dim ofd As New Microsoft.Win32.OpenFileDialog

            If template.IsValidFileExtension Then
                importFileName = template.File
                initialDirectory = Path.GetDirectoryName(importFileName)

                ' The path falls back only when both the file and its directory are missing; the
                ' same file name is then placed under the templates home directory. For example, a
                ' missing D:\old\a.repx in a missing D:\old becomes <current
                ' dir>\Templates\a.repx.
                If Not File.Exists(importFileName) AndAlso Not Directory.Exists(initialDirectory) Then
                    initialDirectory = GetTemplatesHomeDir()
                    importFileName = initialDirectory & Path.DirectorySeparatorChar & Path.GetFileName(importFileName)
                End If

                ofd.FileName = importFileName
                ofd.InitialDirectory = initialDirectory
            Else
                initialDirectory = GetTemplatesHomeDir()
                ofd.InitialDirectory = initialDirectory
            End If

            ofd.Title = Resources.ImportFileSelection
            ofd.DefaultExt = ".repx"
            ' The filter allows every supported type, including .xsd under XML, regardless of the
            ' template's current extension.
            ofd.Filter = "Report Files|*.repx|Word Documents|*.doc;*.docx;*.docm|Excel Workbooks|*.xls;*.xlsx;*.xlsm|XML Files|*.xml;*.xsd"


            ' ShowDialog returns a nullable Boolean; only True proceeds, while cancel or closing
            ' the dialog imports nothing.
            If ofd.ShowDialog() Then
                importFileName = ofd.FileName
                Dim provider As TemplatesDataProvider = CType(DataProvider, TemplatesDataProvider)

                Settings.HostingEnvironment.BOS.BeginTrans()
                provider.ImportFromFile(template.Name, importFileName)
                Settings.HostingEnvironment.BOS.CommitTrans()

                Settings.HostingEnvironment.CurrentViewPanel.Update(template.Name)
            End If

        End Sub

        Private Shared Function GetTemplatesHomeDir() As String
            ' The path is built from Environment.CurrentDirectory, the process working directory,
            ' so it follows any change to the working directory.
            Dim homeDir As String = Environment.CurrentDirectory & Path.DirectorySeparatorChar & "Templates"

            If Not Directory.Exists(homeDir) Then
                Try
                    ' If the Templates folder cannot be created, the current directory itself is
                    ' returned instead of failing.
                    Directory.CreateDirectory(homeDir)
                Catch ex As Exception
                    homeDir = Environment.CurrentDirectory
                End Try
            End If

            Return homeDir
        End Function


        ''' <summary>
        ''' Exports the stored content to a user-chosen file, using the same start-location fallback
        ''' as ImportTemplate.
        ''' </summary>
        Private Sub ExportTemplate()

            Dim template As TemplateRow = CType(Settings.HostingEnvironment().CurrentViewPanel.FocusedRow, TemplateRow)

            If template Is Nothing OrElse Not template.IsValidFileExtension Then Return

            Dim exportFileName As String = template.File

            Dim initialDirectory As String = Path.GetDirectoryName(exportFileName)

            Dim sfd As New Microsoft.Win32.SaveFileDialog

            If Not File.Exists(exportFileName) AndAlso Not Directory.Exists(initialDirectory) Then
                initialDirectory = GetTemplatesHomeDir()
                exportFileName = initialDirectory & Path.DirectorySeparatorChar & Path.GetFileName(exportFileName)
            End If

            sfd.FileName = exportFileName
            sfd.InitialDirectory = initialDirectory
            sfd.Title = Resources.ExportFileSelection
            sfd.DefaultExt = template.FileExtension

            ' The filter depends on the extension: .xlsm also lists .xls/.xlsx, while .xls/.xlsx
            ' omit .xlsm. An unlisted extension builds its own filter, so ".csv" gives ".csv
            ' Files|*.csv".
            Select Case template.FileExtension
                Case ".repx"
                    sfd.Filter = "Report Files|*.repx"
                Case ".doc", ".docx", ".docm"
                    sfd.Filter = "Word Documents|*.doc;*.docx;*.docm"
                Case ".xls", ".xlsx"
                    sfd.Filter = "Excel Workbooks|*.xls;*.xlsx"
                Case ".xlsm"
                    sfd.Filter = "Excel Workbooks|*.xls;*.xlsx;*.xlsm"
                Case ".xml"
                    sfd.Filter = "XML Files|*.xml"
                Case Else
                    sfd.Filter = template.FileExtension & " Files|*" & template.FileExtension
            End Select

            If sfd.ShowDialog() Then
                exportFileName = sfd.FileName

                CType(DataProvider, TemplatesDataProvider).ExportToFile(template.Name, exportFileName)
            End If
        End Sub

        Private Sub ExploreFolder()

            Dim template As TemplateRow = CType(Settings.HostingEnvironment().CurrentViewPanel.FocusedRow, TemplateRow)

            If template Is Nothing OrElse Not template.IsValidFileExtension Then Return

            Dim fileName As String = template.File

            ' Opening the folder needs the file to exist; otherwise the full path is reported in
            ' the exception.
            If Not File.Exists(fileName) Then
                Throw New ASException(String.Format(Resources.FileDoesNotExist, fileName))
            End If

            Dim folderPath As String = Path.GetDirectoryName(fileName)

            ' Explorer is opened on the directory that contains the file, not on the file itself.
            Process.Start("explorer.exe", folderPath)
        End Sub

        ''' <summary>
        ''' Opens the report designer on a temporary export of the template's layout. Only .repx and
        ''' .xml reach here, because the context menu offers the designer for no other extension.
        ''' </summary>
        Private Sub OpenPrintTemplateDesigner()

            Dim template As TemplateRow = CType(Settings.HostingEnvironment().CurrentViewPanel.FocusedRow, TemplateRow)

            If template Is Nothing OrElse Not template.IsValidFileExtension Then Return

            Mouse.OverrideCursor = Cursors.Wait
            Dim fileName As String = SettingsHelper.GetTempFileName(template.FileExtension)

            CType(DataProvider, TemplatesDataProvider).ExportToFile(template.Name, fileName)

            Select Case template.FileExtension
                Case ".repx", ".xml"
                    ' This sets a static DevExpress default, so the extension chosen here stays in
                    ' effect for later report storage in the process.
                    DevExpress.XtraReports.Configuration.Settings.Default.StorageOptions.Extension = template.FileExtension
                    Dim rt As New XtraReportTemplate

                    Try
                        ' PrintObject is assigned before the layout is loaded, inside the same try
                        ' block, so a failure here is also reported as InvalidFileFormat.
                        rt.PrintObject = Settings.HostingEnvironment().DocumentPrint(template.DocType)

                        If template.FileExtension = ".repx" Then
                            rt.LoadLayout(fileName)
                        Else
                            rt.LoadLayoutFromXml(fileName)
                        End If
                        rt.ShowDesignerDialog()
                    Catch
                        Throw New ASException(Resources.InvalidFileFormat)
                    End Try

                Case Else
                    Throw New NotImplementedException()
            End Select

            Mouse.OverrideCursor = Nothing
        End Sub

        ''' <summary>
        ''' Converts a .repx template to XML in place. The temporary .repx export is loaded, saved
        ''' as XML beside the template's file (or in the home directory), and that XML file is
        ''' imported back into the same template, replacing its stored content.
        ''' </summary>
        Private Sub ConvertRepxToXML()
            Try
                Dim template As TemplateRow = CType(Settings.HostingEnvironment().CurrentViewPanel.FocusedRow, TemplateRow)
                If template Is Nothing OrElse Not template.IsValidFileExtension Then Return
                Mouse.OverrideCursor = Cursors.Wait

                Dim exportDirectory As String = Path.GetDirectoryName(template.File)
                ' The XML keeps the base name of the template file. For example, C:\T\inv.repx
                ' gives C:\T\inv.xml; if C:\T is missing, the file goes to <home>\inv.xml.
                Dim exportFileName As String = Path.Combine(exportDirectory, Path.GetFileNameWithoutExtension(template.File) & ".xml")

                If Not Directory.Exists(exportDirectory) Then
                    exportFileName = GetTemplatesHomeDir() & Path.DirectorySeparatorChar & Path.GetFileName(exportFileName)
                End If

                Dim tempFileName As String = SettingsHelper.GetTempFileName(template.FileExtension)
                Dim provider As TemplatesDataProvider = CType(DataProvider, TemplatesDataProvider)
                provider.ExportToFile(template.Name, tempFileName)

                Select Case template.FileExtension
                    Case ".repx"
                        Dim rt As New XtraReportTemplate
                        Try
                            rt.PrintObject = Settings.HostingEnvironment().DocumentPrint(template.DocType)
                            rt.LoadLayout(tempFileName)
                            rt.SaveLayoutToXml(exportFileName)
                            Settings.HostingEnvironment.BOS().BeginTrans()
                            provider.ImportFromFile(template.Name, exportFileName)
                            Settings.HostingEnvironment.BOS().CommitTrans()
                            Settings.HostingEnvironment().CurrentViewPanel.Update(template.Name)

                        Catch
                            Throw New ASException(Resources.InvalidFileFormat)
                        End Try
                    Case Else
                        Throw New NotImplementedException()
                End Select
                Mouse.OverrideCursor = Nothing
            Catch ex As Exception
                ' Every exception, including the InvalidFileFormat ASException from the inner
                ' block, is rewrapped here with only its message kept.
                Throw New ASException(ex.Message)
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Представление списка печатных форм
    ''' </summary>
    Public Class PrintTemplatesDataView
        Inherits DataView(Of PrintTemplate, BusinessObjectsServerBase)

        ''' <summary>
        ''' Chooses both the columns and the sorting: Name plus Caption sorted by Name, or Caption
        ''' plus file type with no sort imposed.
        ''' </summary>
        Private ReadOnly _codeCaptionMode As Boolean

        Public Sub New(ByVal list As List(Of PrintTemplate), Optional ByVal codeCaptionMode As Boolean = False)
            ' The provider wraps the supplied list, so the view shows only the templates it is
            ' given.
            Me.DataProvider = New Core.Directories.PrintTemplatesDataProvider(Settings.HostingEnvironment().BOS(), list)
            _codeCaptionMode = codeCaptionMode
            With Columns
                If _codeCaptionMode Then
                    .Add(NameOf(PrintTemplate.Name), Resources.Code) 'Код
                    .Add(NameOf(PrintTemplate.Caption), Resources.Name) 'Наименование
                Else
                    .Add(NameOf(PrintTemplate.Caption), Resources.Name) 'Наименование
                    .Add(NameOf(PrintTemplate.FileTypeName), Resources.PrintTemplateType) 'Тип печатной формы
                End If
            End With

        End Sub

        Public Overrides Function Caption() As String
            Return Resources.PrintTemplates
        End Function

        Public Overrides ReadOnly Property Name As String
            Get
                Return "PrintTemplates"
            End Get
        End Property

        Protected Overrides Sub BeforeLoadData(ByVal grid As DevExpress.Xpf.Grid.GridControl)
            ' Unlike TemplatesDataView, this sort is applied in code mode whether or not a sort
            ' already exists.
            If Me._codeCaptionMode Then
                Me.ColumnSortOrder(grid, NameOf(PrintTemplate.Name)) = DevExpress.Data.ColumnSortOrder.Ascending
            End If
        End Sub

        Protected Overrides ReadOnly Property DropDownSupported As Boolean
            Get
                Return True
            End Get
        End Property

        Protected Overrides Function ValueMemberLength() As Short
            Return 20
        End Function

        Protected Overrides Function ValueMember(ByVal Index As Integer) As String
            ' Drop-down value is the template Name and the comment is its Caption, the same
            ' pairing TemplatesDataView uses.
            Return Data(Index).Name
        End Function

        Protected Overrides Function CommentMember(ByVal Index As Integer) As String
            Return Data(Index).Caption

        End Function
    End Class

End Namespace
