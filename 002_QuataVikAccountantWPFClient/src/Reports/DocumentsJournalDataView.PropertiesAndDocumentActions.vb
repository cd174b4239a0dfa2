' Documents-journal view logic: it sets which actions and panels are offered, copies the view's
' filter parameters into the journal data provider before a load, sets column visibility and
' default sorting on the panel, and runs the document actions. Flags such as
' IsReceivedTaxInvoices, bInvoicesDocument, bTransportationDocuments and IsDeletedDocJournal pick
' the variant of journal and are read by nearly every member here. The actions work on
' CurrentViewPanel's focused or selected rows and use each row's ISN and fDocType to load or open
' the document. Permanent deletion of documents already marked deleted first exports them to an
' XML file, and deletes them only if that export succeeds.
Imports System.Windows
Imports System.Windows.Input
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Common.CommonConst
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Reports.DocumentsJournalDataProvider
Imports QuataVik.Accountant.WPFClient.DirectoriesInner
Imports QuataVik.Core.BusinessObjects.Common
Imports QuataVik.Core.UI
Imports QuataVik.Core.UI.Reports

Namespace Reports

	Partial Public Class DocumentsJournalDataView
		Inherits DataView(Of DataRow, BusinessObjectsServer)

#Region "#Declarations Filter fields of DataView"

#End Region

#Region " Properties "

		Public Overrides ReadOnly Property DataViewGroup() As String
			Get
				Return "DocumentsJournal"
			End Get
		End Property

		''' <summary>
		''' Received tax invoices load with no loading indicator; every other journal variant always
		''' shows one.
		''' </summary>
		Public Overrides ReadOnly Property LoadingIndication() As LoadIndication
			Get
				If IsReceivedTaxInvoices Then
					Return LoadIndication.None
				Else
					Return LoadIndication.Allways
				End If
			End Get
		End Property

		Public Overrides ReadOnly Property DialogSupported As Boolean
			Get
				Return True
			End Get
		End Property

		Public Overrides ReadOnly Property AllowExport() As Boolean
			Get
				Return MyBase.AllowOperation
			End Get
		End Property

		''' <summary>
		''' The transactions panel is never offered for received tax invoices, whatever the base
		''' permission says.
		''' </summary>
		Public Overrides ReadOnly Property AllowShowTransactions() As Boolean
			Get
				Return MyBase.AllowOperation AndAlso Not IsReceivedTaxInvoices
			End Get
		End Property
		''' <summary>
		''' The transactions panel opens by itself only when it is allowed at all and ShowDC is also
		''' set.
		''' </summary>
		Public Overrides ReadOnly Property ShowTransactionsOnOpen() As Boolean
			Get
				Return MyBase.AllowOperation AndAlso Not IsReceivedTaxInvoices AndAlso ShowDC
			End Get
		End Property
		Public Overrides ReadOnly Property TransactionsControlDefaultPosition() As String
			Get
				Return "Bottom"
			End Get
		End Property

		Public Overrides ReadOnly Property TransactionsPanelCaption() As String
			Get
				Return QuataVik.Accountant.BusinessObjects.Resources.Resources.Transactions
			End Get
		End Property

#End Region

		''' <summary>
		''' Export works by document: the row's ISN is handed to PrepareDocumentToExport.
		''' </summary>
		Public Overrides Function PrepareToExport(row As DataRow) As QuataVik.Core.Exchange.ExchangeBase()
			Return PrepareDocumentToExport(row.ISN)
		End Function

		''' <summary>
		''' The dialog gets this view so it can read and write the view's parameters; its Boolean
		''' result is returned unchanged.
		''' </summary>
		Protected Overrides Function ShowDialog(UseParamValues As Boolean, IsRefreshMode As Boolean) As Boolean
			Dim dialog As New DocumentsJournalShowDialog(Me)
			Return dialog.ShowDialog(UseParamValues, IsRefreshMode)
		End Function

		''' <summary>
		''' Every ID filter below (MTID, InvNumID, EmplID, PartnerID) is always reassigned, with -1
		''' whenever the filter is hidden, empty or cannot be resolved, so an ID from an earlier
		''' load is never carried over.
		''' </summary>
		Protected Overrides Sub ApplyParametersToDataProvider()
			With CType(DataProvider, BusinessObjects.Reports.DocumentsJournalDataProvider)

				.DateBegin = Me.DateBegin
				.DateEnd = Me.DateEnd

				' The deletion-date range is copied only for the deleted-documents journal;
				' otherwise the provider keeps its previous values.
				If IsDeletedDocJournal Then
					.DelStartDate = DelStartDate
					.DelEndDate = DelEndDate
				End If


				' This block is skipped only when the journal is both an invoice journal and a
				' received-tax-invoice journal, or is one of the specialised journals listed; in
				' those cases the provider's DocType is left as it was.
				If Not bInvoicesDocument OrElse Not IsReceivedTaxInvoices Then
					If Not bWGPayments AndAlso Not bMTIncomeAndMTOverheadExp AndAlso Not IsFASystemAmortDocs AndAlso Not bTransportationDocuments _
						AndAlso Not IsECRCheckDocuments AndAlso Not IsPurchaseOrderDocs AndAlso Not IsSentInvoicesForPayment _
						AndAlso Not IsReconciliationStatementDoc Then
						' Me.DocType is a comma-separated list of document-type directory values,
						' and each one is mapped to the numeric code of its fType. For example,
						' two entries whose codes are 3 and 7 build ",3,7", and Mid(…, 2) drops
						' the leading comma to give "3,7".
						If String.IsNullOrWhiteSpace(Me.DocType) Then
							.DocType = ""
						Else
							Dim DocTypeString As String = ""
							Dim DocTypeList() As String = Split(Me.DocType, ",")
							For i = 0 To DocTypeList.Count - 1
								Dim rowDocType As BusinessObjects.DirectoriesInner.DocumentTypesRow = mDocumentTypesDataView.GetRowByValue(DocTypeList(i))
								DocTypeString = DocTypeString & "," & CStr(CByte(rowDocType.fType))
							Next
							.DocType = Mid(DocTypeString, 2)
						End If
					End If
				End If

				If IsShowFilterByCurrCode Then
					.CurrCode = Me.CurrCode
				End If

				' The material code is resolved through the materials cache; a code that is not
				' found gives -1.
				If IsShowFilteringByMT AndAlso Not String.IsNullOrWhiteSpace(Me.MTCode) Then
					Dim mat As MaterialsCacheRow = BOS.Cache.Materials().GetMaterialByCode(MTCode, True)
					If mat IsNot Nothing Then
						.MTID = mat.MTID
					Else
						.MTID = -1
					End If
				Else
					.MTID = -1
				End If

				If IsShowFilterByInvNum AndAlso Not String.IsNullOrWhiteSpace(Me.InvNumCode) Then
					' Any exception while loading the inventory number, such as an unknown code,
					' is swallowed and the filter falls back to -1.
					Try
						Dim InvNum As New BusinessObjects.InvNum(BOS)
						InvNum.Load(InvNumCode)
						.InvNumID = InvNum.InvNumID
					Catch ex As Exception
						.InvNumID = -1
					End Try
				Else
					.InvNumID = -1
				End If

				If IsShowFilteringByEmplID AndAlso Not String.IsNullOrWhiteSpace(Me.EmplCode) Then
					Dim emp As EmployeesCacheRow = BOS.Cache.Employees.GetEmployeeByCode(EmplCode, True)
					If emp IsNot Nothing Then
						.EmplID = emp.EmployeeID
					Else
						.EmplID = -1
					End If
				Else
					.EmplID = -1
				End If


				' The partner filter is ignored for wage, wage-payment, received-tax-invoice,
				' transportation, fixed-asset amortisation and HR journals, even if a partner code
				' was entered.
				If Not bWGDocument AndAlso Not bWGPayments AndAlso Not IsReceivedTaxInvoices AndAlso Not bTransportationDocuments _
					AndAlso Not IsFASystemAmortDocs AndAlso Not bHRDocument AndAlso Not String.IsNullOrWhiteSpace(Me.PartnerCode) Then
					Dim Part As PartnersCacheRow = BOS.Cache.Partners.GetPartnerByCode(Me.PartnerCode, True)
					If Part IsNot Nothing Then
						.PartnerID = Part.PartID
					Else
						.PartnerID = -1
					End If
				Else
					.PartnerID = -1
				End If


				' For these journals the state filter is forced to DraftOrProcessedState and the
				' user's DocState is ignored. The deleted-documents journal leaves the provider's
				' DocState untouched.
				If bWGPayments OrElse IsReceivedTaxInvoices OrElse IsPurchaseOrderDocs OrElse IsSentInvoicesForPayment OrElse IsReconciliationStatementDoc Then
					.DocState = QuataVik.Core.DocumentStates.DraftOrProcessedState
				ElseIf Not IsDeletedDocJournal Then
					.DocState = Me.DocState
				End If

				.Account = mAccount
			End With
		End Sub

		''' <summary>
		''' The base column setup runs only for the "ALLDOCUMENT" report type. For that type
		''' PartTaxCode visibility is also left to the base, because it is set below only for other
		''' types.
		''' </summary>
		Protected Overrides Sub BeforeLoadData(dvp As DataViewPanel)
			If mReportType = "ALLDOCUMENT" Then MyBase.BeforeLoadData(dvp)
			With dvp
				' InvoiceDocShown is true for transportation documents, and for invoice journals
				' except written-off tax invoices. The Extended flag also reveals the ID, state,
				' status and shipping-date columns.
				Dim InvoiceDocShown As Boolean = bTransportationDocuments OrElse (bInvoicesDocument AndAlso mTaxInvoiceDocType <> TaxInvoiceTypes.WrittenOff)
				.ColumnVisible("WayBillN") = InvoiceDocShown OrElse bTransportationDocuments
				.ColumnVisible("InvoiceN") = InvoiceDocShown
				.ColumnVisible("WayBillID") = (InvoiceDocShown OrElse bTransportationDocuments) AndAlso Extended
				.ColumnVisible("InvoiceID") = InvoiceDocShown AndAlso Extended
				.ColumnVisible("RSWayBillStateCaption") = (InvoiceDocShown OrElse bTransportationDocuments) AndAlso Extended
				.ColumnVisible("RSWayBillStatusCaption") = (InvoiceDocShown OrElse bTransportationDocuments) AndAlso Extended
				.ColumnVisible("RSInvoiceStateCaption") = InvoiceDocShown AndAlso Extended
				.ColumnVisible("RSInvoiceStatusCaption") = InvoiceDocShown AndAlso Extended
				.ColumnVisible("ShippingStartDate") = (InvoiceDocShown OrElse bTransportationDocuments) AndAlso Extended
				.ColumnVisible("ShippingTypeCaption") = InvoiceDocShown
				.ColumnVisible("BuyerTaxCode") = InvoiceDocShown
				.ColumnVisible("SummaVAT") = IsReceivedTaxInvoices
				.ColumnVisible("SummaWithVAT") = IsReceivedTaxInvoices
				.ColumnVisible("TaxInvType") = IsReceivedTaxInvoices
				.ColumnVisible("CreatedDocsCount") = IsReceivedTaxInvoices

				' Received tax invoices hide Date and DocNum, and they are also the only journals
				' that show the VAT and created-documents columns.
				.ColumnVisible("Date") = Not IsReceivedTaxInvoices
				.ColumnVisible("DocNum") = Not IsReceivedTaxInvoices
				.ColumnVisible("OrderNum") = IsVisibleOrderNumColumn

				.ColumnVisible("DocType") = (Not bInvoicesDocument OrElse InvoiceDocShown) AndAlso Not bMTIncomeAndMTOverheadExp AndAlso Not IsFASystemAmortDocs
				.ColumnVisible("PartCode") = Not IsReceivedTaxInvoices AndAlso Not IsFASystemAmortDocs
				' PartName follows PartCode by reading back the value just assigned to PartCode.
				.ColumnVisible("PartName") = .ColumnVisible("PartCode")
				If mReportType <> "ALLDOCUMENT" Then .ColumnVisible("PartTaxCode") = (.ColumnVisible("PartCode") AndAlso Not bMTIncomeAndMTOverheadExp)
				.ColumnVisible("InvoiceNumber") = IsPurchaseDocuments

				' The default sort is applied only when the panel has no sorting yet, so a sort
				' the user chose survives reloads. The keys are Date, then OrderNum and DocType
				' when they are visible, then DocNum.
				If Not IsReceivedTaxInvoices AndAlso Not .IsSorted Then
					.ColumnSortOrder("Date") = DevExpress.Data.ColumnSortOrder.Ascending
					If Me.IsVisibleOrderNumColumn Then .ColumnSortOrder("OrderNum") = DevExpress.Data.ColumnSortOrder.Ascending
					If .ColumnVisible("DocType") Then .ColumnSortOrder("DocType") = DevExpress.Data.ColumnSortOrder.Ascending
					.ColumnSortOrder("DocNum") = DevExpress.Data.ColumnSortOrder.Ascending
				End If

				' The handler is removed before it is added so that repeated loads on the same
				' panel never attach it twice.
				RemoveHandler .PreviewKeyDown, AddressOf DocumentsJournalShowDialog_PreviewKeyDown
				AddHandler .PreviewKeyDown, AddressOf DocumentsJournalShowDialog_PreviewKeyDown

			End With
		End Sub

		''' <summary>
		''' Adding needs at least one available document type and is never allowed in the
		''' deleted-documents journal.
		''' </summary>
		Public Overrides ReadOnly Property AllowAdd() As Boolean
			Get
				Return mAvailableDocumentTypesList.Count <> 0 AndAlso Not IsDeletedDocJournal
			End Get
		End Property

		Public Overrides ReadOnly Property AllowView() As Boolean
			Get
				Return True
			End Get
		End Property

		Public Overrides ReadOnly Property AllowEdit() As Boolean
			Get
				Return MyBase.AllowOperation
			End Get
		End Property

		Public Overrides ReadOnly Property AllowCreateCopy() As Boolean
			Get
				Return Not bWGDocument AndAlso Not IsDeletedDocJournal AndAlso Not IsReceivedTaxInvoices AndAlso MyBase.AllowOperation
			End Get
		End Property

		Public Overrides ReadOnly Property AllowDelete() As Boolean
			Get
				Return MyBase.AllowOperation AndAlso Not IsFASystemAmortDocs
			End Get
		End Property

		Public Overrides ReadOnly Property AllowPreview() As Boolean
			Get
				Return True
			End Get
		End Property

		Public Overrides ReadOnly Property AllowDocumentHistory() As Boolean
			Get
				Return True
			End Get
		End Property


		''' <summary>
		''' The new document's type depends on the journal. In invoice journals, received tax
		''' invoices let the user pick a type, written-off ones do nothing, and other invoice
		''' journals open an invoice. Other specialised journals open their fixed type, and the
		''' general journal lets the user pick. The folder is the current panel's Id, or -1 when
		''' there is no panel.
		''' </summary>
		Public Overrides Sub Add()
			Try
				Dim FolderId As Integer = -1
				If CurrentViewPanel IsNot Nothing Then
					FolderId = CurrentViewPanel.Id
				End If

				If bInvoicesDocument Then
					If mTaxInvoiceDocType = TaxInvoiceTypes.WrittenOff OrElse mTaxInvoiceDocType = TaxInvoiceTypes.Received Then
						If mTaxInvoiceDocType = TaxInvoiceTypes.Received Then
							Dim typesView As IDataView = mDocumentTypesDataView
							Dim browser = New ModalBrowser(typesView, False)
							browser.Owner = Settings.HostingEnvironment
							browser.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
							If browser.Show(False) Then
								' The row the user picked in the browser is turned into its value
								' member and mapped back through the same view to its fType.
								Dim value As String = typesView.ValueMember(browser.SelectedRowIndex)
								Dim DocType As DocumentType = mDocumentTypesDataView.GetRowByValue(value).fType
								CreateNewDocFromMenu(DocType)
							End If
						End If
					Else
						ShowDocument(Guid.Empty, DocumentType.MTInvoiceDoc, False, False, FolderId)
					End If

				ElseIf bTransportationDocuments Then
					ShowDocument(Guid.Empty, DocumentType.MTMoveDoc, False, False, FolderId)

				ElseIf IsECRCheckDocuments Then
					ShowDocument(Guid.Empty, DocumentType.MTInvoiceRetailDoc, False, False, FolderId)

				ElseIf IsSentInvoicesForPayment Then
					ShowDocument(Guid.Empty, DocumentType.InvoiceForPayDoc, False, False, FolderId)

				ElseIf IsReconciliationStatementDoc Then
					ShowDocument(Guid.Empty, DocumentType.ReconciliationDoc, False, False, FolderId)

				Else
					Dim typesView As IDataView = mDocumentTypesDataView
					Dim browser = New ModalBrowser(typesView, False)
					browser.Owner = Settings.HostingEnvironment
					browser.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
					If browser.Show(False) Then
						Dim value As String = typesView.ValueMember(browser.SelectedRowIndex)
						Dim DocType As DocumentType = mDocumentTypesDataView.GetRowByValue(value).fType
						CreateNewDocFromMenu(DocType)
					End If
				End If
			Catch ex As Exception
				Settings.ErrorHandler(ex)
			End Try
		End Sub

		''' <summary>
		''' This has its own handler so that a failure while opening the document is reported
		''' without reaching the caller.
		''' </summary>
		Private Sub CreateNewDocFromMenu(DocType As DocumentType)
			Try
				ShowDocument(Guid.Empty, DocType, False, False, If(CurrentViewPanel Is Nothing, -1, CurrentViewPanel.Id))
			Catch e As Exception
				Settings.ErrorHandler(e)
			End Try
		End Sub

		''' <summary>
		''' Edit, View and CreateCopy all go through ShowDoc and differ only in the read-only and
		''' copy flags.
		''' </summary>
		Public Overrides Sub Edit()
			ShowDoc()
		End Sub

		Public Overrides Sub View()
			ShowDoc(True)
		End Sub

		Public Overrides Sub CreateCopy()
			ShowDoc(, True)
		End Sub

		''' <summary>
		''' Nothing happens without a panel or a focused row. The document opens with the panel's Id
		''' as its folder.
		''' </summary>
		Private Sub ShowDoc(Optional ByVal IsReadOnly As Boolean = False, Optional ByVal forCreateCopy As Boolean = False)
			If CurrentViewPanel IsNot Nothing Then
				With CurrentViewPanel
					If Not IsNothing(.FocusedRow) Then
						Dim focused As DataRow = CType(.FocusedRow, DataRow)
						If focused IsNot Nothing Then
							ShowDocument(focused.ISN, focused.fDocType, IsReadOnly, forCreateCopy, .Id)
						End If
					End If
				End With
			End If
		End Sub

		''' <summary>
		''' In the deleted-documents journal, Delete removes the documents permanently. Elsewhere it
		''' deletes the focused document through DeleteDocument and refreshes only that row when
		''' this succeeds.
		''' </summary>
		Public Overrides Sub Delete()
			If CurrentViewPanel IsNot Nothing Then
				With CurrentViewPanel
					If Not IsNothing(.FocusedRow) Then
						If IsDeletedDocJournal Then
							FullDeleteDeletedDocs()
						Else
							Dim foc As DataRow = CType(.FocusedRow, DataRow)
							If foc IsNot Nothing Then
								Dim isn As Guid = foc.ISN
								If DeleteDocument(isn, foc.fDocType, False) Then
									.Update(isn, True)
								End If
							End If
						End If
					End If
				End With
			End If
		End Sub

		''' <summary>
		''' With at most one row selected, it uses the selected row, or the focused row when none is
		''' selected. It asks for confirmation using the document's description and throws if that
		''' document is not marked deleted. With several rows selected there is one confirmation
		''' showing the count, and rows that are not marked deleted are skipped silently.
		''' </summary>
		Private Sub FullDeleteDeletedDocs()
			If CurrentViewPanel IsNot Nothing Then
				Dim Doc As Document
				Dim vFullDelDocList As New List(Of Document)
				If CurrentViewPanel.GetSelectedCount <= 1 Then
					Dim foc As DataRow
					If CurrentViewPanel.GetSelectedCount = 1 Then
						foc = CurrentViewPanel.GetSelectedRows(Of DataRow)(0)
					Else
						foc = CType(CurrentViewPanel.FocusedRow, DataRow)
					End If
					If foc IsNot Nothing Then
						Doc = BOS.CS.LoadDocument(foc.fDocType, foc.ISN, False)
						If Doc IsNot Nothing AndAlso Doc.IsDeleted Then
							If QuataVik.Core.UI.MessageBox.Show(String.Format(QuataVik.Core.Resources.ConfDocFullDelete, Doc.Decode(True)), ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Warning, MessageBoxResult.No) = MessageBoxResult.No Then Exit Sub
							vFullDelDocList.Add(Doc)
						Else
							Throw New QuataVik.Core.ASException(QuataVik.Core.Resources.UnnecessaryMakeThisOperation)
						End If
					End If
				Else
					If QuataVik.Core.UI.MessageBox.Show(String.Format(QuataVik.Core.Resources.ConfSelDocFullDelete, CurrentViewPanel.GetSelectedCount), ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Warning, MessageBoxResult.No) = MessageBoxResult.No Then Exit Sub
					Dim foc As DataRow
					For Each foc In CurrentViewPanel.GetSelectedRows(Of DataRow)
						Doc = BOS.CS.LoadDocument(foc.fDocType, foc.ISN, False)
						If Doc IsNot Nothing AndAlso Doc.IsDeleted Then vFullDelDocList.Add(Doc)
					Next
				End If
				' An empty list, for example when every selected row was skipped, is reported as
				' an error rather than ignored.
				If vFullDelDocList.Count = 0 Then Throw New QuataVik.Core.ASException(QuataVik.Core.Resources.OperationNotWritten)
				Mouse.OverrideCursor = Cursors.Wait
				' Nothing is deleted unless the XML export succeeds. Each document is reloaded
				' first, so one whose deleted mark has been cleared since the first load is kept.
				If ExportDeletedDocumentsToXML(vFullDelDocList) Then
					For Each Doc In vFullDelDocList
						Doc = BOS.CS.LoadDocument(Doc.ISN, False)
						If Doc.IsDeleted Then DeleteDocumentWithOutConfirm(Doc, True)
					Next
					Mouse.OverrideCursor = Nothing
					' A single document updates just its row; several documents refresh the whole
					' panel.
					If vFullDelDocList.Count = 1 Then
						CurrentViewPanel.Update(vFullDelDocList(0).ISN, True)
					Else
						CurrentViewPanel.Refresh(False)
					End If
				Else
					If Mouse.OverrideCursor IsNot Nothing Then Mouse.OverrideCursor = Nothing
				End If
			End If
		End Sub

		''' <summary>
		''' The file name ends with a month-day, underscore, hour-minute-second stamp. Because
		''' FileMode.CreateNew refuses an existing file, two exports in the same second fail with
		''' the IOException below.
		''' </summary>
		Private Function ExportDeletedDocumentsToXML(ByVal mDocuments As List(Of Document)) As Boolean
			Dim ExportDir As String = QuataVik.Core.UI.Settings.GetExportDirectory()
			Dim ExportFileName As String = ExportDir & "\" & "Export_" & "DeletedDocuments" & Format(Date.Now, "MMdd_HHmmss") & ".xml"

			Try
				Using stream As New System.IO.FileStream(ExportFileName, System.IO.FileMode.CreateNew)
					Dim xwrsettings As New Xml.XmlWriterSettings()
					xwrsettings.Encoding = System.Text.Encoding.UTF8
					xwrsettings.NamespaceHandling = Xml.NamespaceHandling.OmitDuplicates
					xwrsettings.Indent = True

					Dim xw As System.Xml.XmlWriter = System.Xml.XmlWriter.Create(stream, xwrsettings)

					Dim exch As QuataVik.Accountant.BusinessObjects.Exchange.ExchangeProcessor = New QuataVik.Accountant.BusinessObjects.Exchange.ExchangeProcessor

					Using xw
						xw.WriteStartDocument()
						xw.WriteStartElement("Exchange", "http://schemas.example/Accountant/6.0")


						' Documents are written in DocDate, then DocOrderNum order, and every
						' exchange object from each document's PrepareToExport goes under a single
						' Exchange root element.
						For Each row As Document In From r In mDocuments Order By r.DocDate, r.DocOrderNum
							If row IsNot Nothing Then

								Dim exchangeObjects() As QuataVik.Core.Exchange.ExchangeBase = row.PrepareToExport()

								If exchangeObjects IsNot Nothing AndAlso exchangeObjects.Count > 0 Then
									For Each exchObject As QuataVik.Core.Exchange.ExchangeBase In exchangeObjects
										exch.Serialize(exchObject, xw)
									Next
								End If
							End If
						Next
						xw.WriteEndElement()

						xw.WriteEndDocument()
						xw.Flush()
					End Using

				End Using
			Catch UAEx As UnauthorizedAccessException
				' Each failure shows a message and returns False, which stops the caller from
				' deleting anything.
				QuataVik.Core.UI.MessageBox.Show(QuataVik.Core.Resources.IBAccessDenied + Constants.vbNewLine + ExportDir, QuataVik.Accountant.BusinessObjects.Common.CommonConst.ProgramName, MessageBoxButton.OK, MessageBoxImage.Warning)
				Return False
			Catch IOEx As IO.IOException
				QuataVik.Core.UI.MessageBox.Show(String.Format(QuataVik.Core.Resources.FileAlreadyExists, ExportFileName), QuataVik.Accountant.BusinessObjects.Common.CommonConst.ProgramName, MessageBoxButton.OK, MessageBoxImage.Warning)
				Return False
			Catch ex As Exception
				Settings.ErrorHandler(ex)
				Return False
			End Try
			Return True
		End Function

		''' <summary>
		''' RowHandle -1 means the focused row; any other value selects that row. The result is the
		''' first item of the preview tuple, or Nothing when there is no panel or no row.
		''' </summary>
		Public Overrides Function Preview(Optional ByVal RowHandle As Integer = -1, Optional ByVal Template As QuataVik.Core.Directories.PrintTemplate = Nothing) As Object
			If CurrentViewPanel Is Nothing Then Return Nothing
			Dim row As DataRow
			If RowHandle = -1 Then
				row = CType(CurrentViewPanel.FocusedRow, DataRow)
			Else
				row = CType(CurrentViewPanel.Row(RowHandle), DataRow)
			End If
			If row IsNot Nothing Then
				Return modDocumentWindow.GetDocumentPreviewTemplate(row.ISN).Item1
			End If
			Return Nothing
		End Function

		''' <summary>
		''' The focused document's ISN opens its change log in a separate DocumentLogDataView.
		''' </summary>
		Public Overrides Sub DocumentHistory()
			If CurrentViewPanel Is Nothing Then Exit Sub
			Dim row As DataRow = CType(CurrentViewPanel.FocusedRow, DataRow)
			If row IsNot Nothing Then
				Dim view = New DocumentLogDataView(row.ISN)
				view.Show(False, True)
			End If
		End Sub

	End Class

End Namespace
