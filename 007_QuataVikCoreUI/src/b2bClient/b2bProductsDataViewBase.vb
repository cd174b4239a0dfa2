' Defines the grid of b2b products and services: a data provider fetches the rows, and a
' ShowDetails parameter chooses which description column is visible and is also passed to that
' provider. Commands on a single record open a b2bProductWindow that is given the id of the
' current view panel. Deletes and attachment changes go through a b2b client that is created for
' each operation, authenticated with the BOS, and disposed by Using. After a change on the server,
' each operation sets the actor's last update date and refreshes the affected rows in the panel.
' The context menu is rebuilt from the focused row and the current selection, and group edits or
' deletes gather their failures into an error report instead of stopping.
Imports QuataVik.b2b
Imports QuataVik.Core.b2bClient
Imports QuataVik.Core.Data
Imports QuataVik.Core.DirectoriesInner
Imports QuataVik.Core.UI.DirectoriesInner
Imports DevExpress.Data
Imports DevExpress.Mvvm.Native
Imports System.IO
Imports System.Windows
Imports System.Windows.Input

Namespace b2bClient
	Public Class b2bProductsDataViewBase
		Inherits DataView(Of b2bProductRowBase, BusinessObjectsServerBase)

		''' <summary>
		''' Column keys must match the names used in BeforeLoadData ("Description",
		''' "HasDescription") and in EditSelected, because visibility and editing look columns up by
		''' these strings.
		''' </summary>
		Public Sub New()

			DataProvider = New b2bProductsDataProviderBase(Settings.HostingEnvironment.BOS())

			' Registers ShowDetails with a default of False; the ShowDetails property reads and
			' writes it through this same key, so both must be renamed together.
			AddParameter("ShowDetails", Resources.Details, False, "", True, Nothing)

			With Columns
				.Add("Code", Resources.Code)
				.Add("Name", Resources.Name)
				.Add("FullName", Resources.FullName)
				.Add("FirstUnit", Resources.MeasureUnit)
				.Add("FirstUnitHasFraction", Resources.Fraction)
				.Add("FirstUnitBarCodes", Resources.BarCodes)
				.Add("CPACode", Resources.CPACodeShort)
				.Add("Category", Resources.Category)
				.Add("IsService", Resources.IsService)
				.Add("IsWebAccess", Resources.IsAvailableOnPatverSite)
				.Add("IsClosed", Resources.Closed)
				.Add("HasImage", Resources.Image)
				' Unlike the other columns, this caption is a literal rather than a resource.
				.Add("HasAttachment", "Pdf")
				.Add("HasDescription", Resources.Description)
				' Both description columns share one caption, but BeforeLoadData shows only one of
				' them at a time.
				.Add("Description", Resources.Description)

			End With

		End Sub

		Public Overrides Function Caption() As String
			Return Resources.ManageB2BProductsAndServices
		End Function

		Public Overrides ReadOnly Property Name As String
			Get
				Return "b2bProducts"
			End Get
		End Property

		Public Overrides ReadOnly Property HelpID As String
			Get
				' The help topic depends on the system type: marketplace installations get one id
				' and every other system type gets the other.
				If SettingsHelper.SystemType = SystemTypes.MarketPlace Then
					Return "b2bProductsAndServices"
				Else
					Return "b2b.quatavik.am_Lists_Products"
				End If
			End Get
		End Property

		''' <summary>
		''' Runs before each load, so toggling ShowDetails in the dialog switches the visible
		''' description column on the next refresh.
		''' </summary>
		Protected Overrides Sub BeforeLoadData(ByVal dvp As DataViewPanel)

			With dvp

				.ColumnVisible("Description") = ShowDetails
				' This is the inverse of the line above, so exactly one of Description and
				' HasDescription is visible at any time.
				.ColumnVisible("HasDescription") = (Me.ShowDetails = False)

				' The Code sort is applied only when the panel has no sort yet, so a sort chosen
				' by the user survives reloads.
				If Not dvp.IsSorted Then
					dvp.ColumnSortOrder("Code") = DevExpress.Data.ColumnSortOrder.Ascending
				End If

			End With

		End Sub

		''' <summary>
		''' This is the single source of the flag, which ShowDialog edits and
		''' ApplyParametersToDataProvider copies to the provider; CBool converts the stored object
		''' value.
		''' </summary>
		Public Property ShowDetails() As Boolean
			Get
				Return CBool(Parameters("ShowDetails").Value)
			End Get
			Set(ByVal value As Boolean)
				Parameters("ShowDetails").Value = value
			End Set
		End Property

		Public Overrides ReadOnly Property LoadingIndication() As LoadIndication
			Get
				Return LoadIndication.Allways
			End Get
		End Property

		Public Overrides ReadOnly Property DialogSupported() As Boolean
			Get
				Return True
			End Get
		End Property

		''' <summary>
		''' Returns True when the user confirms, after copying the checkbox back into ShowDetails,
		''' and returns False on cancel without touching the parameter.
		''' </summary>
		Protected Overrides Function ShowDialog(ByVal useParamValues As Boolean, isRefreshMode As Boolean) As Boolean
			Dim dw As DialogWindow = New DialogWindow

			With dw
				.Caption = Caption()
				.Name = Name
				.HelpId = HelpID
			End With

			Dim lg As DevExpress.Xpf.LayoutControl.LayoutGroup = dw.AddHorizontalLayoutGroup(Nothing)

			Dim ctrlShowDetails As DevExpress.Xpf.Editors.BaseEdit = dw.AddBooleanControl(lg, "ShowDetails", Resources.Details, True)
			' When useParamValues is False the editor starts as Nothing rather than showing the
			' current parameter value.
			ctrlShowDetails.EditValue = If(useParamValues, ShowDetails, Nothing)

			' The store-values button is offered only when the dialog is not opened for a refresh.
			If Not isRefreshMode Then
				dw.AddStoreValuesButton(lg)
			End If

			If dw.ShowDialog = True Then
				ShowDetails = dw("ShowDetails")
				Return True
			End If

			Return False

		End Function

		Protected Overrides Sub ApplyParametersToDataProvider()

			' CType assumes the provider set in the constructor; any other provider type would
			' raise InvalidCastException here.
			CType(DataProvider, b2bProductsDataProviderBase).ShowDetails = ShowDetails

		End Sub

		''' <summary>
		''' Add, edit, delete and copy all follow AllowOperation, while viewing (below) is allowed
		''' unconditionally.
		''' </summary>
		Public Overrides ReadOnly Property AllowAdd() As Boolean
			Get
				Return AllowOperation
			End Get
		End Property

		Public Overrides ReadOnly Property AllowView() As Boolean
			Get
				Return True
			End Get
		End Property

		Public Overrides ReadOnly Property AllowEdit() As Boolean
			Get
				Return AllowOperation
			End Get
		End Property

		Public Overrides ReadOnly Property AllowDelete() As Boolean
			Get
				Return AllowOperation
			End Get
		End Property

		Public Overrides ReadOnly Property AllowCreateCopy() As Boolean
			Get
				Return AllowOperation
			End Get
		End Property

		''' <summary>
		''' A view panel is required because the new window receives its id; a new product document
		''' is built from the BOS alone, with no id.
		''' </summary>
		Public Overrides Sub Add()

			If Settings.HostingEnvironment.CurrentViewPanel Is Nothing Then
				Return
			End If

			Dim w As b2bProductWindow = New b2bProductWindow()

			w.Doc = New b2bProduct(Settings.HostingEnvironment.BOS())
			w.dvpID = Settings.HostingEnvironment.CurrentViewPanel.Id

			w.Show(False)

		End Sub

		''' <summary>
		''' Loads the focused row's product by Id for editing; without a focused row nothing
		''' happens. View below differs only in passing True to Show.
		''' </summary>
		Public Overrides Sub Edit()

			If Settings.HostingEnvironment.CurrentViewPanel Is Nothing Then
				Return
			End If

			Dim row As b2bProductRowBase = Settings.HostingEnvironment.CurrentViewPanel.FocusedRow()
			If row Is Nothing Then
				Return
			End If

			Dim w As b2bProductWindow = New b2bProductWindow()
			w.Doc = New b2bProduct(Settings.HostingEnvironment.BOS(), row.Id)
			w.dvpID = Settings.HostingEnvironment.CurrentViewPanel.Id
			w.Show(False)

		End Sub

		Public Overrides Sub View()

			If Settings.HostingEnvironment.CurrentViewPanel Is Nothing Then
				Return
			End If

			Dim row As b2bProductRowBase = Settings.HostingEnvironment.CurrentViewPanel.FocusedRow()
			If row Is Nothing Then
				Return
			End If

			Dim w As b2bProductWindow = New b2bProductWindow()
			w.Doc = New b2bProduct(Settings.HostingEnvironment.BOS(), row.Id)
			w.dvpID = Settings.HostingEnvironment.CurrentViewPanel.Id
			w.Show(True)

		End Sub

		''' <summary>
		''' The product is loaded and then cloned, so the window edits a separate object rather than
		''' the loaded original.
		''' </summary>
		Public Overrides Sub CreateCopy()

			If Settings.HostingEnvironment.CurrentViewPanel Is Nothing Then
				Return
			End If

			Dim row As b2bProductRowBase = Settings.HostingEnvironment.CurrentViewPanel.FocusedRow()
			If row Is Nothing Then
				Return
			End If

			Dim doc As b2bProduct = New b2bProduct(Settings.HostingEnvironment.BOS(), row.Id)

			Dim w As b2bProductWindow = New b2bProductWindow()
			w.Doc = doc.Clone()
			w.dvpID = Settings.HostingEnvironment.CurrentViewPanel.Id
			w.Show(False)

		End Sub

		''' <summary>
		''' The product is loaded before confirming so the prompt can show its Code; the default
		''' button is No, so pressing Enter does not delete.
		''' </summary>
		Public Overrides Sub Delete()

			If Settings.HostingEnvironment.CurrentViewPanel Is Nothing Then
				Return
			End If

			Dim row As b2bProductRowBase = Settings.HostingEnvironment.CurrentViewPanel.FocusedRow()
			If row Is Nothing Then
				Return
			End If

			Dim doc As b2bProduct = New b2bProduct(Settings.HostingEnvironment.BOS(), row.Id)
			If MessageBox.Show(String.Format(Resources.ConfRecordDel, doc.Code), Settings.HostingEnvironment.ApplicationName(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
				' The actor id from the core parameters scopes both the delete and the last-update
				' stamp.
				Dim actorId As Integer = Settings.HostingEnvironment.BOS().CoreParams.B2BActorId
				Using b2bClient As QuataVik.b2b.b2bClient = Settings.HostingEnvironment.BOS().CreateB2BClient()
					b2bClient.AuthenticationProvider = Settings.HostingEnvironment.BOS()
					b2bClient.DeleteProduct(actorId, doc.Id)
					b2bClient.SetActorLastUpdateDate(actorId)
				End Using
				' Refreshes the deleted product's row in the panel by its id.
				Settings.HostingEnvironment.CurrentViewPanel.Update(doc.Id, True)
			End If

		End Sub

		''' <summary>
		''' Rebuilt from the focused row: a row with an attachment gets view, replace and remove
		''' commands, and a row without one gets only attach.
		''' </summary>
		Protected Overrides Sub InitContextFunctions()

			If Settings.HostingEnvironment.CurrentViewPanel Is Nothing Then
				Return
			End If

			With Settings.HostingEnvironment.CurrentViewPanel

				Dim row As b2bProductRowBase = CType(.FocusedRow(), b2bProductRowBase)
				If Not IsNothing(row) Then
					If row.HasAttachment Then
						.AddContextFunction("ContextFunctions", "ViewAttachments", Resources.ViewAttachments, New ButtonClickFunction(AddressOf ViewAttachments), "attach_16.png", "", False, True)
						.AddContextFunction("ContextFunctions", "EditAttachmentFile", Resources.EditAttachmentFile, New ButtonClickFunction(AddressOf EditAttachmentFile), "attach_pdf_16.png", "", False, True)
						.AddContextFunction("ContextFunctions", "DeleteAttachmentFile", Resources.DeleteAttachmentFile, New ButtonClickFunction(AddressOf DeleteAttachmentFile), "attach_cancel_16.png", "", True, True)
					Else
						.AddContextFunction("ContextFunctions", "AttachPdfFile", Resources.AttachPdfFile, New ButtonClickFunction(AddressOf AttachPdfFile), "attach_pdf_16.png", "", True, True)
					End If
					' The separator is added only when a row is focused, so it follows the
					' attachment commands.
					.AddContextSeparator("ContextFunctions")
				End If

				' Group edit needs edit permission and at least one selected row.
				If AllowEdit AndAlso .GetSelectedAny() Then
					.AddContextFunction("ContextFunctions", "EditSelected", Resources.EditSelected, New ButtonClickFunction(AddressOf EditSelected), "groupEdit_16.png", "", True, True)
				End If

				' Group delete also requires the BOS user to be an admin.
				If AllowDelete AndAlso .GetSelectedAny() AndAlso Settings.HostingEnvironment.BOS().IsAdmin Then
					.AddContextFunction("ContextFunctions", "DeleteSelected", Resources.DeleteSelected, New ButtonClickFunction(AddressOf DeleteSelected), "groupDelete_16.png", "", True, True)
				End If

			End With

		End Sub

		Private Sub ViewAttachments()

			If Settings.HostingEnvironment.CurrentViewPanel Is Nothing Then
				Return
			End If

			Dim row As b2bProductRowBase = Settings.HostingEnvironment.CurrentViewPanel.FocusedRow()
			If row Is Nothing Then
				Return
			End If

			' Shows the attachments for the focused row's product, found by its row Id.
			b2bModule.ViewProductAttachmentsById(row.Id)

		End Sub

		''' <summary>
		''' Works in two server round trips around a file dialog: it first checks for existing
		''' attachments, then asks for a file, then creates the attachment record and uploads the
		''' file.
		''' </summary>
		Private Sub AttachPdfFile()

			If Settings.HostingEnvironment.CurrentViewPanel Is Nothing Then
				Return
			End If

			Dim row As b2bProductRowBase = Settings.HostingEnvironment.CurrentViewPanel.FocusedRow()
			If row Is Nothing Then
				Return
			End If

			' The wait cursor covers only the server calls and is cleared before the file dialog
			' opens.
			Mouse.OverrideCursor = Cursors.Wait

			Dim actorId As Integer = Settings.HostingEnvironment.BOS().CoreParams.B2BActorId
			Dim doc As b2bProduct = New b2bProduct(Settings.HostingEnvironment.BOS(), row.Id)

			Using b2bClient As QuataVik.b2b.b2bClient = Settings.HostingEnvironment.BOS().CreateB2BClient()
				b2bClient.AuthenticationProvider = Settings.HostingEnvironment.BOS()
				Try
					' Attachments are looked up by the product Guid, not by the row Id.
					Dim attachments As List(Of Attachment) = b2bClient.GetProductAttachments(actorId, doc.Guid)
					If attachments IsNot Nothing AndAlso attachments.Count >= 1 Then
						' An existing attachment blocks adding another; the exception is thrown
						' inside the Try, so the Catch reports it through ErrorHandler and the
						' method returns before any file dialog.
						Throw New ASException(Resources.ExistAttachment)
					End If
				Catch ex As Exception
					Settings.ErrorHandler(ex)
					Return
				End Try
			End Using

			Mouse.OverrideCursor = Nothing

			' Cancelling or choosing nothing returns an empty string, which ends the operation
			' here.
			Dim fn As String = BrowsePdfFile()
			If String.IsNullOrWhiteSpace(fn) Then
				Return
			End If

			If doc Is Nothing Then
				Return
			End If

			Mouse.OverrideCursor = Cursors.Wait

			Using b2bClient As QuataVik.b2b.b2bClient = Settings.HostingEnvironment.BOS().CreateB2BClient()
				b2bClient.AuthenticationProvider = Settings.HostingEnvironment.BOS()
				Try
					' Only the file name part is sent, e.g. "C:\docs\spec.pdf" becomes "spec.pdf";
					' the description is fixed.
					Dim attachment As New Attachment() With {.FileName = IO.Path.GetFileName(fn), .Description = "PDF attachment"}
					' The record is created first and its returned id tells the upload which
					' attachment the file content belongs to.
					Dim result As Integer = b2bClient.AddProductAttachment(actorId, doc.Guid, attachment)
					b2bClient.UploadProductAttachment(actorId, doc.Guid, result, fn)
					b2bClient.SetActorLastUpdateDate(actorId)
				Catch ex As Exception
					' Server errors are reported, and the row is still refreshed afterwards.
					Settings.ErrorHandler(ex)
				End Try
			End Using

			Settings.HostingEnvironment.CurrentViewPanel.Update(doc.Id, True)

			Mouse.OverrideCursor = Nothing

		End Sub

		''' <summary>
		''' Replaces the file of an existing attachment. The product is read through the b2b client
		''' by row Id, and attachments are requested only when the product reports HasAttachment.
		''' </summary>
		Private Sub EditAttachmentFile()

			If Settings.HostingEnvironment.CurrentViewPanel Is Nothing Then
				Return
			End If

			Dim row As b2bProductRowBase = Settings.HostingEnvironment.CurrentViewPanel.FocusedRow()
			If row Is Nothing Then
				Return
			End If

			Try
				Mouse.OverrideCursor = Cursors.Wait

				Dim doc As Product = Nothing
				Dim actorId As Integer = Settings.HostingEnvironment.BOS().CoreParams.B2BActorId
				Dim attachmentId As Integer
				Dim attachments As List(Of Attachment) = Nothing
				Using b2bClient As QuataVik.b2b.b2bClient = Settings.HostingEnvironment.BOS().CreateB2BClient()
					b2bClient.AuthenticationProvider = Settings.HostingEnvironment.BOS()
					' doc is kept after the Using block because its Guid and Id are needed for the
					' later upload and refresh.
					doc = b2bClient.GetProduct(row.Id)
					If Not doc Is Nothing AndAlso doc.HasAttachment Then
						Dim productGuid As Guid = doc.Guid
						attachments = b2bClient.GetProductAttachments(actorId, productGuid)
					End If
				End Using

				Mouse.OverrideCursor = Nothing

				' With one attachment it is used directly; with several the user picks one in a
				' modal browser, and cancelling returns.
				If attachments IsNot Nothing AndAlso attachments.Count >= 1 Then
					If attachments.Count = 1 Then
						attachmentId = attachments.Item(0).Id
					Else
						' The fetched list becomes the browser's data, and the selected index is
						' read back from the same view's Data.
						Dim dv As IDataView = New b2bAttachmentsDataView(attachments)
						Dim mdb As ModalBrowser = New ModalBrowser(dv, False)
						mdb.WindowStartupLocation = WindowStartupLocation.CenterScreen
						If mdb.Show(False) Then
							Dim attachmentView As b2bAttachmentsRow = CType(dv.Data(mdb.SelectedRowIndex), b2bAttachmentsRow)
							' Nothing compares as the default value of the type, so a row whose ID
							' equals that default leaves attachmentId at its initial 0.
							If attachmentView.ID <> Nothing Then
								attachmentId = attachmentView.ID
							End If
						Else
							Return
						End If
					End If
				Else
					' An empty or missing list throws, and the outer Catch reports it through
					' ErrorHandler.
					Throw New ASException(Resources.NoAttachmentsFound)
				End If

				Dim fn As String = BrowsePdfFile()
				If String.IsNullOrWhiteSpace(fn) Then
					Return
				End If

				If doc Is Nothing Then
					Return
				End If

				Mouse.OverrideCursor = Cursors.Wait

				Using b2bClient As QuataVik.b2b.b2bClient = Settings.HostingEnvironment.BOS().CreateB2BClient()
					b2bClient.AuthenticationProvider = Settings.HostingEnvironment.BOS()
					Dim attachment As New Attachment() With {.FileName = IO.Path.GetFileName(fn), .Description = "PDF attachment"}
					attachment.Id = attachmentId
					' The metadata is updated under the same attachment id, then the upload
					' replaces that attachment's file content.
					b2bClient.EditProductAttachment(actorId, doc.Guid, attachment)
					b2bClient.UploadProductAttachment(actorId, doc.Guid, attachmentId, fn)
					b2bClient.SetActorLastUpdateDate(actorId)
				End Using

				Settings.HostingEnvironment.CurrentViewPanel.Update(doc.Id, True)

				Mouse.OverrideCursor = Nothing
			Catch ex As Exception
				Settings.ErrorHandler(ex)
			End Try

		End Sub

		''' <summary>
		''' Follows the same selection steps as EditAttachmentFile, but keeps only the product Guid,
		''' which is needed for the delete call after the first client has been disposed.
		''' </summary>
		Private Sub DeleteAttachmentFile()

			If Settings.HostingEnvironment.CurrentViewPanel Is Nothing Then
				Return
			End If

			Dim row As b2bProductRowBase = Settings.HostingEnvironment.CurrentViewPanel.FocusedRow()
			If row Is Nothing Then
				Return
			End If

			Try
				Mouse.OverrideCursor = Cursors.Wait

				Dim actorId As Integer = Settings.HostingEnvironment.BOS().CoreParams.B2BActorId
				Dim attachmentId As Integer
				Dim productGuid As Guid
				Dim attachments As List(Of Attachment) = Nothing
				Using b2bClient As QuataVik.b2b.b2bClient = Settings.HostingEnvironment.BOS().CreateB2BClient()
					b2bClient.AuthenticationProvider = Settings.HostingEnvironment.BOS()
					Dim doc As Product = b2bClient.GetProduct(row.Id)
					If Not doc Is Nothing AndAlso doc.HasAttachment Then
						productGuid = doc.Guid
						attachments = b2bClient.GetProductAttachments(actorId, productGuid)
					End If
				End Using
				Mouse.OverrideCursor = Nothing

				If attachments IsNot Nothing AndAlso attachments.Count >= 1 Then
					If attachments.Count = 1 Then
						' A single attachment is chosen without asking.
						attachmentId = attachments.Item(0).Id
					Else
						Dim dv As IDataView = New b2bAttachmentsDataView(attachments)
						Dim mdb As ModalBrowser = New ModalBrowser(dv, False)
						mdb.WindowStartupLocation = WindowStartupLocation.CenterScreen
						If mdb.Show(False) Then
							Dim attachmentView As b2bAttachmentsRow = CType(dv.Data(mdb.SelectedRowIndex), b2bAttachmentsRow)
							If attachmentView.ID <> Nothing Then
								attachmentId = attachmentView.ID
							End If
						Else
							Return
						End If
					End If
				Else
					Throw New ASException(Resources.NoAttachmentsFound)
				End If

				' attachmentId equal to Nothing (0 for Integer) ends the method silently; because
				' OrElse short-circuits, no question is shown in that case, and any answer other
				' than Yes also returns.
				If attachmentId = Nothing OrElse MessageBox.Show(Resources.DeleteAttachmentFile + Chr(13) + Chr(10) + Resources.AskContinue, Settings.HostingEnvironment.ApplicationName(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) <> MessageBoxResult.Yes Then
					Return
				End If

				Mouse.OverrideCursor = Cursors.Wait

				Using b2bClient As QuataVik.b2b.b2bClient = Settings.HostingEnvironment.BOS().CreateB2BClient()
					b2bClient.AuthenticationProvider = Settings.HostingEnvironment.BOS()
					b2bClient.DeleteProductAttachment(actorId, productGuid, attachmentId)
					b2bClient.SetActorLastUpdateDate(actorId)
				End Using

				' The row is refreshed by row.Id because no product object is kept here.
				Settings.HostingEnvironment.CurrentViewPanel.Update(row.Id, True)

				Mouse.OverrideCursor = Nothing
			Catch ex As Exception
				Settings.ErrorHandler(ex)
			End Try

		End Sub

		''' <summary>
		''' Returns the chosen PDF path, or an empty string when the user cancels. Exceptions are
		''' swallowed, so the caller gets whatever fn held when the failure happened.
		''' </summary>
		Private Function BrowsePdfFile() As String

			Dim fn As String = ""

			Try
				Dim dlg As Microsoft.Win32.OpenFileDialog = New Microsoft.Win32.OpenFileDialog

				' The key is opened read-only just to seed the start folder; if the key or the
				' ImportDirectory value is missing, the current directory is used instead.
				Dim regtryKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SettingsHelper.RegistryKey, False)
				If regtryKey IsNot Nothing Then
					dlg.InitialDirectory = CStr(regtryKey.GetValue("ImportDirectory", Directory.GetCurrentDirectory()))
					regtryKey.Close()
				Else
					dlg.InitialDirectory = Directory.GetCurrentDirectory()
				End If

				With dlg
					.DefaultExt = ".pdf"
					.Filter = "PDF files (*.pdf)|*.pdf"
					' ShowDialog returns a nullable Boolean, and only True counts as a file being
					' picked.
					If .ShowDialog Then
						fn = .FileName
						If Not String.IsNullOrWhiteSpace(fn) Then
							' The key is reopened with CreateSubKey to get write access; picking
							' "D:\in\a.pdf" stores "D:\in" for the next browse.
							regtryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(SettingsHelper.RegistryKey)
							regtryKey.SetValue("ImportDirectory", IO.Path.GetDirectoryName(fn))
							regtryKey.Close()
						End If
					End If
				End With

			Catch ex As Exception

			End Try

			Return fn

		End Function

		''' <summary>
		''' The selection is captured before the dialog opens, so the same rows are edited and
		''' refreshed even if the panel changes meanwhile.
		''' </summary>
		Private Sub EditSelected()

			Dim rows As List(Of b2bProductRowBase) = Settings.HostingEnvironment.CurrentViewPanel.GetSelectedRows(Of b2bProductRowBase)()

			Dim errRepViewer As EnumerateErrorsReportViewer = New EnumerateErrorsReportViewer(Resources.ASerrWindow, "GroupEditb2bProducts")

			Dim dw As DialogWindow = New DialogWindow(Nothing)
			' The validation handler rejects the dialog when no change box is ticked.
			AddHandler dw.WindowValidation, AddressOf GroupEditDialogValidation
			With dw
				.Caption = Resources.EditSelected
				.Name = "EditSelectedb2bProducts"
			End With

			' Each change-demand control pairs a value with a checkbox named field & "Chb", which
			' the validation handler and IsFieldChanged read.
			DialogChangeDemandControls.AddChangeDemandDropDownControl(dw, "CPACode", Resources.CPACodeShort, New b2bCPACodesDataViewBase(), False, False, False, True, -1, Nothing, True)
			DialogChangeDemandControls.AddChangeDemandDropDownControl(dw, "Category", Resources.Category, New b2bCategoriesDataViewBase(True, True, False), False, False, False, True, -1, Nothing, True)
			DialogChangeDemandControls.AddChangeDemandBooleanControl(dw, "IsWebAccess", Resources.IsAvailableOnPatverSite, False, Nothing)
			DialogChangeDemandControls.AddChangeDemandBooleanControl(dw, "IsClosed", Resources.Closed, False, Nothing)
			If dw.ShowDialog = True Then

				Dim isAnyEdited As Boolean = False
				Mouse.OverrideCursor = Cursors.Wait
				For Each b2bProductRow In rows
					' Each product is reloaded fresh by Id and stored on its own, so one failure
					' does not stop the rest.
					Dim oneIsEdited As Boolean = IsEditedOneb2bProduct(New b2bProduct(Settings.HostingEnvironment.BOS(), b2bProductRow.Id), dw, errRepViewer)
					' The flag only ever moves from False to True, so a single success is enough
					' to trigger the update stamp below.
					If Not isAnyEdited Then
						If oneIsEdited Then
							isAnyEdited = True
						End If
					End If
				Next

				' The actor's last update date is set once for the whole batch, and only if at
				' least one product was stored.
				If isAnyEdited Then
					Using b2bClient As QuataVik.b2b.b2bClient = Settings.HostingEnvironment.BOS().CreateB2BClient()
						b2bClient.AuthenticationProvider = Settings.HostingEnvironment.BOS()
						b2bClient.SetActorLastUpdateDate(Settings.HostingEnvironment.BOS().CoreParams.B2BActorId)
					End Using
				End If

				Mouse.OverrideCursor = Nothing

				If errRepViewer.HasErrors Then
					errRepViewer.Show(False, True)
				End If

				' Every selected row is refreshed, including those that failed, so the grid
				' matches the server.
				For Each b2bProductRow In rows
					Settings.HostingEnvironment.CurrentViewPanel.Update(b2bProductRow.Id, True)
				Next

			End If

		End Sub

		''' <summary>
		''' The four field names must match the controls added in EditSelected; when none of their
		''' "Chb" boxes is ticked, the handler throws ASException.
		''' </summary>
		Private Sub GroupEditDialogValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)

			Dim fields As List(Of String) = New List(Of String)(New String() {"CPACode", "Category", "IsWebAccess", "IsClosed"})

			Dim isAnyFieldChecked As Boolean
			For Each field In fields
				If CBool(dialog(field & "Chb")) Then
					isAnyFieldChecked = True
					Exit For
				End If
			Next

			If Not isAnyFieldChecked Then
				Throw New ASException(Resources.NoFieldEditDemand)
			End If

		End Sub

		''' <summary>
		''' Copies only the fields whose change box is ticked, then stores the product flagged as a
		''' group edit within a BOS transaction. Returns True only after the commit; otherwise it
		''' rolls back an open transaction, records the exception and returns False.
		''' </summary>
		Private Function IsEditedOneb2bProduct(ByVal b2bProductDoc As b2bProduct, ByVal dialog As DialogWindow, ByVal errorRepViewer As EnumerateErrorsReportViewer) As Boolean

			Dim retVal As Boolean = False

			Try
				With b2bProductDoc
					If DialogChangeDemandControls.IsFieldChanged(dialog, "CPACode") Then
						.CPACode = dialog("CPACode")
					End If
					If DialogChangeDemandControls.IsFieldChanged(dialog, "Category") Then
						.Category = dialog("Category")
					End If
					If DialogChangeDemandControls.IsFieldChanged(dialog, "IsWebAccess") Then
						.IsWebAccess = dialog("IsWebAccess")
					End If
					If DialogChangeDemandControls.IsFieldChanged(dialog, "IsClosed") Then
						.IsClosed = dialog("IsClosed")
					End If

					Settings.HostingEnvironment.BOS().BeginTrans()
					.Store(New StoreRequest() With {.IsGroupEdited = True})
					Settings.HostingEnvironment.BOS().CommitTrans()
				End With
				retVal = True
			Catch ex As Exception
				' The transaction is rolled back only if it is still active, because the failure
				' may have happened before BeginTrans or after CommitTrans.
				If Settings.HostingEnvironment.BOS().ActiveTrans Then
					Settings.HostingEnvironment.BOS().RollBackTrans()
				End If
				errorRepViewer.AddError(ex, Nothing)
			End Try

			Return retVal

		End Function

		''' <summary>
		''' Asks once, showing the number of selected rows, then deletes each product through one
		''' shared client. With 5 rows selected and 2 failures: 3 deletes, one update stamp, 2
		''' errors in the report, and all 5 rows refreshed.
		''' </summary>
		Private Sub DeleteSelected()

			Dim errRepViewer As EnumerateErrorsReportViewer = New EnumerateErrorsReportViewer(Resources.DeleteSelected, "GroupDeleteb2bProducts")
			Dim dvp As DataViewPanel = Settings.HostingEnvironment.CurrentViewPanel
			Dim rows As List(Of b2bProductRowBase) = dvp.GetSelectedRows(Of b2bProductRowBase)()

			If MessageBox.Show(String.Format(Resources.ApproveDelete, CStr(rows.Count), Resources.Product), Settings.HostingEnvironment.ApplicationName(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then

				Mouse.OverrideCursor = Cursors.Wait

				Dim actorId As Integer = Settings.HostingEnvironment.BOS().CoreParams.B2BActorId

				Dim isDeleteExecuted As Boolean = False
				Using b2bClient As QuataVik.b2b.b2bClient = Settings.HostingEnvironment.BOS().CreateB2BClient()
					b2bClient.AuthenticationProvider = Settings.HostingEnvironment.BOS()
					For Each row2Delete In rows
						Try
							' The product is loaded to get its Id; a load failure is caught like a
							' delete failure.
							Dim doc As b2bProduct = New b2bProduct(Settings.HostingEnvironment.BOS(), row2Delete.Id)
							b2bClient.DeleteProduct(actorId, doc.Id)
							If Not isDeleteExecuted Then
								isDeleteExecuted = True
							End If
						Catch ex As Exception
							' Only the message is recorded here, whereas group edit passes the
							' whole exception.
							errRepViewer.AddError(ex.Message)
						End Try
					Next
					' The update stamp is sent only if at least one delete succeeded.
					If isDeleteExecuted Then
						b2bClient.SetActorLastUpdateDate(actorId)
					End If
				End Using

				Mouse.OverrideCursor = Nothing

				If errRepViewer.HasErrors Then
					errRepViewer.Show(False, True)
				End If

				For Each row2Update In rows
					dvp.Update(row2Update.Id, True)
				Next

			End If

		End Sub

	End Class

End Namespace
