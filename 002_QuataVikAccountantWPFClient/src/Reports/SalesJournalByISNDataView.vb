' Shows the sales journal narrowed to one document, identified by its ISN, by reusing the
' inherited sales journal view. The constructor registers a DocISN parameter and extends the
' caption. ShowDialog skips the filter dialog on the first showing and offers the inherited
' filters only on refresh. ApplyParametersToDataProvider lets the base copy its filters first,
' then clears the date range and sets the document filter, so the date range is cleared on every
' apply.
Imports System.Windows
Imports System.Windows.Controls

Namespace Reports
	Public Class SalesJournalByISNDataView
		Inherits QuataVik.Accountant.WPFClient.Reports.SalesJournalDataView

		''' <summary>
		''' The parameter must be added before DocISN is assigned, because the property reads and
		''' writes Parameters("DocISN").
		''' </summary>
		Sub New(ISN As Guid, Optional sCaption As String = "")
			MyBase.New()
			Me.AddParameter("DocISN", QuataVik.Core.Resources.DocumentISN, Guid.Empty, "", True, Nothing)
			DocISN = ISN
			If Not String.IsNullOrWhiteSpace(sCaption) Then
				' JournalCaption already holds the sales journal resource text here, because field
				' initializers run after MyBase.New and before the rest of the constructor body.
				' For example, sCaption "X" yields the resource text followed by " - X".
				JournalCaption += " - " & sCaption
			End If
		End Sub

		Private JournalCaption As String = QuataVik.Accountant.BusinessObjects.Resources.SalesJournal

		''' <summary>
		''' The stored Object is returned without explicit conversion and relies on implicit
		''' conversion to Guid.
		''' </summary>
		Private Property DocISN As Guid
			Get
				Return Me.Parameters("DocISN").Value
			End Get
			Set(value As Guid)
				Me.Parameters("DocISN").Value = value
			End Set
		End Property

		Public Overrides ReadOnly Property Name As String
			Get
				Return "SalesJournalByISN"
			End Get
		End Property

		''' <summary>
		''' Caption and CaptionToolTip both return the same, possibly extended, caption.
		''' </summary>
		Public Overrides Function Caption() As String
			Return JournalCaption
		End Function

		Public Overrides Function CaptionToolTip() As String
			Return JournalCaption
		End Function

		''' <summary>
		''' On the first showing the report opens straight away with the constructor's parameters;
		''' the dialog appears only on refresh.
		''' </summary>
		Protected Overrides Function ShowDialog(UseParamValues As Boolean, IsRefreshMode As Boolean) As Boolean
			If Not IsRefreshMode Then 'if it is first showing report window
				Return True
			End If

			' One chart-of-accounts view instance feeds both the income and the expense account
			' drop-downs.
			Dim COADataView As New Accountant.WPFClient.Directories.ChartOfAccountsListDataView(True, BusinessObjects.Directories.ChartOfAccountsNodeType.All, BusinessObjects.Directories.ChartOfAccountsPartnerIdentType.All)
			Dim Dialog As New QuataVik.Core.UI.DialogWindow
			Dialog.Caption = QuataVik.Accountant.BusinessObjects.Resources.SalesJournal
			Dialog.Name = Name
			Dialog.HelpId = HelpID

			' Each control is prefilled from the current property when UseParamValues is True.
			' Otherwise it gets an empty code, False for check boxes, or "1" for the three
			' code/caption options below.
			Dialog.AddDropDownControl("Storage", QuataVik.Core.Resources.Storage, New Accountant.WPFClient.Directories.StoragesDataView()).Code = If(UseParamValues, Storage, String.Empty)
			Dialog.AddDropDownControl("MaterialGroup", QuataVik.Core.Resources.Group, New Accountant.WPFClient.Directories.MTGroupDataView()).Code = If(UseParamValues, MaterialGroup, String.Empty)
			Dialog.AddDropDownControl("MaterialCode", QuataVik.Accountant.BusinessObjects.Resources.MaterialValue, New Accountant.WPFClient.Directories.MaterialsDataView(), , , Not UseParamValues, , 12).Code = If(UseParamValues, MaterialCode, String.Empty)
			Dialog.AddDropDownControl("ServiceCode", QuataVik.Core.Resources.Service, New Accountant.WPFClient.Directories.ServicesDataView(True), , , , , 6).Code = If(UseParamValues, ServiceCode, String.Empty)
			Dialog.AddDropDownControl("FACode", QuataVik.Accountant.BusinessObjects.Resources.FixedAssets, New QuataVik.Accountant.WPFClient.Reports.FACardFoldersDataView("4", True)).Code = If(UseParamValues, FACode, String.Empty)
			Dialog.AddDropDownControl("SyntIncAccCode", QuataVik.Accountant.BusinessObjects.Resources.EarnAcc, COADataView, , , Not UseParamValues).Code = If(UseParamValues, SyntIncAccCode, String.Empty)
			Dialog.AddDropDownControl("SyntExpAccCode", QuataVik.Accountant.BusinessObjects.Resources.ExpAcc, COADataView, , , Not UseParamValues).Code = If(UseParamValues, SyntExpAccCode, String.Empty)
			CType(Dialog.AddBooleanControl("ShowByDiffParties", QuataVik.Core.Resources.ByDiffParties, True), DevExpress.Xpf.Editors.CheckEdit).IsChecked = If(UseParamValues, ShowByDiffParties, False)
			Dialog.AddDropDownControl("CurrCode", QuataVik.Core.Resources.Currency, New QuataVik.Core.UI.Directories.CurrencyDataView(True)).Code = If(UseParamValues, CurrCode, String.Empty)
			Dialog.AddLine()
			CType(Dialog.AddBooleanControl("ShowCurrencies", QuataVik.Accountant.BusinessObjects.Resources.ShowCurrencies, True), DevExpress.Xpf.Editors.CheckEdit).IsChecked = If(UseParamValues, ShowCurrencies, False)
			CType(Dialog.AddBooleanControl("ShowVATSumma", QuataVik.Accountant.BusinessObjects.Resources.ShowVATSumma, True), DevExpress.Xpf.Editors.CheckEdit).IsChecked = If(UseParamValues, ShowVATSumma, False)
			Dim AdditionalGroup = Dialog.AddVerticalLayoutGroup(, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, QuataVik.Core.Resources.Additional)
			AdditionalGroup.Orientation = Orientation.Vertical
			AdditionalGroup.HorizontalAlignment = HorizontalAlignment.Left : AdditionalGroup.Width = 650
			' The additional group opens expanded only when current values are used and
			' ShowMTAdditionalColumns is already True.
			AdditionalGroup.IsCollapsible = True : AdditionalGroup.IsCollapsed = Not (UseParamValues AndAlso ShowMTAdditionalColumns)
			Dialog.AddDropDownControl(AdditionalGroup, "MTCodeCaption", QuataVik.Accountant.BusinessObjects.Resources.ShowMTCodeCaption, New Accountant.WPFClient.DirectoriesInner.MTCodeAndCaptionReviewOptionDataView, True).Code = If(UseParamValues, MTCodeCaptionOption, "1")
			Dialog.AddDropDownControl(AdditionalGroup, "MTGroupCodeCaption", QuataVik.Accountant.BusinessObjects.Resources.ShowMTGroupCodeCaption, New Accountant.WPFClient.DirectoriesInner.CodeAndCaptionReviewOptionDataView, True).Code = If(UseParamValues, MTGroupCodeCaptionOption, "1")
			Dialog.AddDropDownControl(AdditionalGroup, "StorageCodeCaption", QuataVik.Accountant.BusinessObjects.Resources.ShowStorageCodeCaption, New Accountant.WPFClient.DirectoriesInner.CodeAndCaptionReviewOptionDataView, True).Code = If(UseParamValues, StorageCodeCaptionOption, "1")
			CType(Dialog.AddBooleanControl(AdditionalGroup, "ShowMTAdditionalColumns", QuataVik.Accountant.BusinessObjects.Resources.ShowMTAdditionalColumns), DevExpress.Xpf.Editors.CheckEdit).IsChecked = If(UseParamValues, ShowMTAdditionalColumns, False)

			' On confirmation each control's value is written back to its property and True is
			' returned. On cancel nothing is changed and False is returned.
			If Dialog.ShowDialog Then
				Storage = Dialog.Value("Storage")
				MaterialGroup = Dialog.Value("MaterialGroup")
				MaterialCode = Dialog.Value("MaterialCode")
				ServiceCode = Dialog.Value("ServiceCode")
				FACode = Dialog.Value("FACode")
				SyntIncAccCode = Dialog.Value("SyntIncAccCode")
				SyntExpAccCode = Dialog.Value("SyntExpAccCode")
				ShowByDiffParties = Dialog.Value("ShowbyDiffParties")
				CurrCode = Dialog.Value("CurrCode")
				ShowCurrencies = Dialog.Value("ShowCurrencies")
				ShowVATSumma = Dialog.Value("ShowVATSumma")
				MTCodeCaptionOption = Dialog.Value("MTCodeCaption")
				MTGroupCodeCaptionOption = Dialog.Value("MTGroupCodeCaption")
				StorageCodeCaptionOption = Dialog.Value("StorageCodeCaption")
				ShowMTAdditionalColumns = Dialog.Value("ShowMTAdditionalColumns")
				Return True
			End If

			Return False
		End Function

		''' <summary>
		''' The dates are cleared and DocISN is set after the base call, so these values replace any
		''' the base assigned to the same provider members.
		''' </summary>
		Protected Overrides Sub ApplyParametersToDataProvider()
			MyBase.ApplyParametersToDataProvider()

			With CType(DataProvider, BusinessObjects.Reports.SalesJournalDataProvider)
				.DateBegin = Nothing
				.DateEnd = Nothing
				.DocISN = DocISN
			End With
		End Sub

	End Class
End Namespace
