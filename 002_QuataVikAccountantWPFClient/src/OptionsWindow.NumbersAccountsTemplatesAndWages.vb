' Builds four panels of the options window, each only the first time it is shown: document
' numbering, default accounts, print templates per document type, and wage settings. Every Fill
' method first sets HelpID and then returns early if its loaded flag is already set, so going back
' to a panel switches the help topic without rebuilding it. The three grids are added to
' LoadedGrids and grouped by a hidden Group text column whose two-digit prefix keeps the groups in
' a fixed order. StoreDocumentPrintTemplates finds the template grid by its name under
' PrintTemplates, so FillPrintTemplates must have run first.
Imports System.Windows
Imports System.Windows.Controls
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports DevExpress.Utils
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.LayoutControl

Partial Public Class OptionsWindow
	Inherits DevExpress.Xpf.Core.DXWindow



	''' <summary>
	''' Shows DocNumsList in a grid grouped by document group, with a read-only document type
	''' caption beside an editable NewValue number column. The grid is built once and kept in
	''' DocNumbers.
	''' </summary>
	Private Sub FillDocNumPanel()
		HelpID = "Options_DocNumbers"
		If bDocNumPanelLoaded Then Return
		DocNumsList = InitDocNumsList()
		Dim Grid As DocumentGridControl = New DocumentGridControl
		LoadedGrids.Add(Grid)
		' This is set through the class, not the instance, so it applies to every grid control,
		' not only this one.
		DataControlBase.AllowInfiniteGridSize = True
		Grid.ItemsSource = DocNumsList
		Grid.ShowButtons = False
		Grid.AllowDelete = False
		With Grid
			Dim groupColumn As DocumentGridColumn = .AddStringColumn("Group", QuataVik.Core.Resources.Group, 5)
			Dim c2 As DocumentGridColumn = .AddStringColumn("ParCaption", QuataVik.Core.Resources.DocumentType, 20)
			With c2
				.AllowMoving = DefaultBoolean.False
				.AllowEditing = DefaultBoolean.True
				.ReadOnly = True
			End With

			Dim c3 As DocumentGridColumn = .AddStringColumn("NewValue", QuataVik.Core.Resources.Number, 13)
			With c3
				.AllowMoving = DefaultBoolean.False
				.AllowEditing = DefaultBoolean.True
				.ReadOnly = False
			End With
			Grid.View.NavigationStyle = GridViewNavigationStyle.Cell
			With Grid.View
				.AutoWidth = True
				.AllowColumnFiltering = False
				.AllowGrouping = False
				.AllowSorting = False
				.AllowDrop = False
				.ShowGroupPanel = False
				.AllowColumnMoving = False
			End With
			' The grid groups by the Group column and then hides it, so the group label only
			' appears in the group row headers. Group row handles are negative and -1 is the first
			' group row, so after everything is collapsed only the first group is open.
			Grid.Grid.GroupBy(groupColumn, False)
			groupColumn.Visible = False
			Grid.Grid.CollapseAllGroups()
			Grid.Grid.ExpandGroupRow(-1)
		End With

		DocNumbers.Children.Add(Grid)
		bDocNumPanelLoaded = True
	End Sub

	''' <summary>
	''' Builds one ParamAccs row per default account setting. Each row holds the parameter's ID, its
	''' caption, its current value from BOS.Params() and a group label. Within a group, rows appear
	''' in the order they are added here. For example, the settlement account row gets the label "01
	''' " followed by the Bank text, so it lands in the first group.
	''' </summary>
	Public Function InitAccList() As List(Of ParamAccs)
		Dim accList = New List(Of ParamAccs)

		' The numeric prefixes 01 to 07 decide the order of the groups when the grid groups by
		' this text. Changing a prefix moves the whole group.
		Dim bank As String = "01 " & QuataVik.Core.Resources.Bank
		Dim currAccounting As String = "02 " & CurrAccounting
		Dim incomes As String = "03 " & QuataVik.Accountant.BusinessObjects.Resources.Resources.Incomes
		Dim sales As String = "04 " & QuataVik.Core.Resources.Sales
		Dim storage As String = "05 " & StorageAndQW
		Dim cash As String = "06 " & QuataVik.Core.Resources.Cash
		Dim other As String = "07 " & QuataVik.Core.Resources.Other

		accList.Add(New ParamAccs(BusinessObjects.ParamManager.SettlAccountID, QuataVik.Core.Resources.SettlementAccount, BOS.Params().SettlAccount, bank))
		accList.Add(New ParamAccs(BusinessObjects.ParamManager.IBCreditAccountID, IBCreditAcc, BOS.Params().IBCreditAccount, bank))
		accList.Add(New ParamAccs(BusinessObjects.ParamManager.IBDebetAccountID, IBDebetAcc, BOS.Params().IBDebetAccount, bank))
		accList.Add(New ParamAccs(BusinessObjects.ParamManager.DefaultBankAcquiringAccountID, BankAcquiringAccount, BOS.Params().DefaultBankAcquiringAccount, bank))

		accList.Add(New ParamAccs(BusinessObjects.ParamManager.IncomeAccountID, IncomeAccount, BOS.Params().IncomeAccount, currAccounting))
		accList.Add(New ParamAccs(BusinessObjects.ParamManager.ExpensesAccountID, ExpenseAccount, BOS.Params().ExpensesAccount, currAccounting))
		accList.Add(New ParamAccs(BusinessObjects.ParamManager.TransitAccountID, TransitAccount, BOS.Params().TransitAccount, currAccounting))
		accList.Add(New ParamAccs(BusinessObjects.ParamManager.ConversionIncAccID, ConversionIncomeAccount, BOS.Params().ConversionIncAcc, currAccounting))
		accList.Add(New ParamAccs(BusinessObjects.ParamManager.ConversionExpAccID, ConversionExpenseAccount, BOS.Params().ConversionExpAcc, currAccounting))

		accList.Add(New ParamAccs(BusinessObjects.ParamManager.CreditForServAccID, CreditAccForServ, BOS.Params().CreditForServAcc, incomes))
		accList.Add(New ParamAccs(BusinessObjects.ParamManager.DepositServAccID, DepositAccForServ, BOS.Params().DepositServAcc, incomes))
		accList.Add(New ParamAccs(BusinessObjects.ParamManager.CreditForMTAccID, CreditAccForMT, BOS.Params().CreditForMTAcc, incomes))
		accList.Add(New ParamAccs(BusinessObjects.ParamManager.DepositMTAccID, DepositAccForMT, BOS.Params().DepositMTAcc, incomes))
		accList.Add(New ParamAccs(BusinessObjects.ParamManager.DbVATAccountID, DbVatAccount, BOS.Params().DbVATAccount, incomes))
		accList.Add(New ParamAccs(BusinessObjects.ParamManager.DbImportVATAccountID, DbImportVatAccount, BOS.Params().DbImportVATAccount, incomes))
		accList.Add(New ParamAccs(BusinessObjects.ParamManager.CrImportVATAccountID, CrImportVatAccount, BOS.Params().CrImportVATAccount, incomes))
		accList.Add(New ParamAccs(BusinessObjects.ParamManager.CustomsFeeSyntAccountID, CustomsFeeSyntAcc, BOS.Params().CustomsFeeSyntAccount, incomes))
		accList.Add(New ParamAccs(BusinessObjects.ParamManager.CustomsDutySyntAccountID, CustomsDutySyntAcc, BOS.Params().CustomsDutySyntAccount, incomes))
		accList.Add(New ParamAccs(BusinessObjects.ParamManager.CustomsValueSyntAccountID, CustomsValueSyntAcc, BOS.Params().CustomsValueSyntAccount, incomes))

		accList.Add(New ParamAccs(BusinessObjects.ParamManager.SaleDbAccountID, SaleDBAcc, BOS.Params().SaleDbAccount, sales))
		accList.Add(New ParamAccs(BusinessObjects.ParamManager.GetDepositAccID, GetDepositAcc, BOS.Params().GetDepositAcc, sales))
		accList.Add(New ParamAccs(BusinessObjects.ParamManager.MTSaleIncomeAccID, OptionsSaleIncomeAcc, BOS.Params().MTSaleIncomeAcc, sales))
		accList.Add(New ParamAccs(BusinessObjects.ParamManager.MTSaleExpenseAccID, OptionsSaleExpenseAcc, BOS.Params().MTSaleExpenseAcc, sales))
		accList.Add(New ParamAccs(BusinessObjects.ParamManager.ProfitsAccFromFASaleID, ProfitsAccFromFASale, BOS.Params().ProfitsAccFromFASale, sales))
		accList.Add(New ParamAccs(BusinessObjects.ParamManager.MTRetailSaleIncomeAccID, OptionsRetailSaleIncomeAcc, BOS.Params().MTRetailSaleIncomeAcc, sales))
		accList.Add(New ParamAccs(BusinessObjects.ParamManager.RetailSaleDbAccID, RetailSaleDbAcc, BOS.Params().RetailSaleDbAcc, sales))
		accList.Add(New ParamAccs(BusinessObjects.ParamManager.CrVATAccountID, CrVatAccount, BOS.Params().CrVATAccount, sales))
		accList.Add(New ParamAccs(BusinessObjects.ParamManager.ReturnFromCustomerIncAccID, ReturnFromCustomerIncAcc, BOS.Params().ReturnFromCustomerIncAcc, sales))

		accList.Add(New ParamAccs(BusinessObjects.ParamManager.MTAccountID, MTAccount, BOS.Params().MTAccount, storage))
		accList.Add(New ParamAccs(BusinessObjects.ParamManager.VarianceAccID, VarianceTransitAccount, BOS.Params().VarianceAcc, storage))
		accList.Add(New ParamAccs(BusinessObjects.ParamManager.RvlAccID, MTRvlAcc, BOS.Params().RvlAcc, storage))
		accList.Add(New ParamAccs(BusinessObjects.ParamManager.QWOffBalanceAccID, QWOffBalanceAcc, BOS.Params().QWOffBalanceAcc, storage))

		' The "07" group has only this one row.
		accList.Add(New ParamAccs(BusinessObjects.ParamManager.OffBalanceCorAccID, OffBalanceCorAcc, BOS.Params().OffBalanceCorAcc, other))

		Return accList
	End Function

	''' <summary>
	''' Uses the same grid layout as the document numbers panel. Here, however, NewValue is a
	''' dropdown over the chart of accounts, and only administrators may change it. The result of
	''' InitAccList is stored in the accList field, which is the list bound to the grid.
	''' </summary>
	Private Sub FillAccounts()
		HelpID = "Options_Accounts"
		If bAccountsPanelLoaded Then Return
		accList = InitAccList()

		Dim Grid As DocumentGridControl = New DocumentGridControl
		LoadedGrids.Add(Grid)
		DataControlBase.AllowInfiniteGridSize = True
		Grid.ItemsSource = accList
		Grid.ShowButtons = False
		Grid.AllowDelete = False
		With Grid
			Dim groupColumn As DocumentGridColumn = .AddStringColumn("Group", QuataVik.Core.Resources.Group, 5)
			Dim c2 As DocumentGridColumn = .AddStringColumn("ParCaption", AccName, 20)
			With c2
				.AllowMoving = DefaultBoolean.False
				.AllowEditing = DefaultBoolean.True
				.ReadOnly = True
			End With

			' Feeds the account dropdown with chart of accounts entries of every node type.
			Dim ldv As ChartOfAccountsListDataView = New ChartOfAccountsListDataView(True, BusinessObjects.Directories.ChartOfAccountsNodeType.All)

			Dim c3 As DocumentGridColumn = .AddDropDownColumn("NewValue", QuataVik.Core.Resources.Account, ldv)
			With c3
				.AllowMoving = DefaultBoolean.False
				' BOS.IsAdmin is read only when the panel is first built. Because of the loaded
				' flag, the editability of this column is fixed for the life of the window.
				.AllowEditing = If(BOS.IsAdmin, DefaultBoolean.True, DefaultBoolean.False)
				.ReadOnly = Not BOS.IsAdmin
			End With

			Grid.View.NavigationStyle = GridViewNavigationStyle.Cell
			With Grid.View
				.AutoWidth = True
				.AllowColumnFiltering = False
				.AllowGrouping = False
				.AllowSorting = False
				.AllowDrop = False
				.ShowGroupPanel = False
				.AllowColumnMoving = False
			End With
			Grid.Grid.GroupBy(groupColumn, False)
			groupColumn.Visible = False
			Grid.Grid.CollapseAllGroups()
			Grid.Grid.ExpandGroupRow(-1)
		End With

		Accounts.Children.Add(Grid)
		bAccountsPanelLoaded = True
	End Sub

	''' <summary>
	''' Maps a document type to its group label, or to an empty string when the user has no access
	''' to the matching subsystem. FillPrintTemplates drops any type that gets an empty string. For
	''' example, a storage document for a user without materials access returns "" and is not
	''' listed.
	''' </summary>
	Private Function GetDocGroupByType(ByVal docType As BusinessObjects.DocumentType) As String
		Dim group As String = ""

		' The first matching branch wins, so the order of these tests decides the group of a type
		' that passes more than one of them. InvoiceForPayDoc is kept out of the storage group even
		' when it passes the MT test, and falls through to the later tests.
		If (BOS.CS.IsMTDocument(docType) OrElse docType = BusinessObjects.DocumentType.MTMoveDoc) AndAlso docType <> BusinessObjects.DocumentType.InvoiceForPayDoc Then
			' Returning here, instead of falling through to the later tests, keeps a storage
			' document out of the Accounting group when access is missing. The same holds for the
			' three branches below.
			If Not isHasAccessMaterialsSS Then
				Return group
			End If
			group = "02 " & QuataVik.Core.Resources.Storage
		ElseIf BOS.CS.IsQWDocument(docType) Then
			If Not isHasAccessShortLifeItemsSS Then
				Return group
			End If
			group = "03 " & ShortLifeItems
		ElseIf BOS.CS.IsSalaryDocument(docType) Then
			If Not isHasAccessSalarySS Then
				Return group
			End If
			group = "04 " & QuataVik.Accountant.BusinessObjects.Resources.Resources.Salary
		ElseIf BOS.CS.IsFixedAssetsDocument(docType) OrElse docType = BusinessObjects.DocumentType.FAPIO_PuttingIntoOperationDoc Then
			If Not isHasAccessFixedAssetsSS Then
				Return group
			End If
			group = "05 " & FixedAssets
		Else
			' Any type that passes none of the tests goes to Accounting, with no access check.
			group = "01 " & Accounting
		End If

		Return group
	End Function

	''' <summary>
	''' Reads all print template types and keeps those with fType below 100 that get a non-empty
	''' group. Each kept type becomes a DocPrintTemplateRow holding its current template for the
	''' current user. The rows are bound to a grid whose NewValue dropdown is served by
	''' GridClickDropDown.
	''' </summary>
	Public Sub FillPrintTemplates()
		HelpID = "Options_PrintingTemplates"
		If bPrintTemplatesLoaded Then Return
		Dim templatesTypes As List(Of QuataVik.Core.DirectoriesInner.PrintTemplatesTypesRow) = BOS.GetPrintTemplatesTypesDataProvider().Execute()
		DocTemplates = New List(Of DocPrintTemplateRow)

		For Each row As QuataVik.Core.DirectoriesInner.PrintTemplatesTypesRow In templatesTypes
			' The per-user value is read for every template type, including those filtered out
			' below.
			Dim currentValue As String = BOS.Params().PrintTemplate(row.fType, BOS.UserId)

			' Only types below 100 are treated as document types. The fType value is used directly
			' as the DocumentType.
			If row.fType < 100 Then
				Dim docType As BusinessObjects.DocumentType = row.fType

				Dim docGroupName As String = GetDocGroupByType(docType)
				If String.IsNullOrWhiteSpace(docGroupName) Then
					Continue For
				End If

				DocTemplates.Add(New DocPrintTemplateRow(docType, row.fComment, currentValue, docGroupName))
			End If
		Next

		Dim Grid As DocumentGridControl = New DocumentGridControl
		LoadedGrids.Add(Grid)
		DataControlBase.AllowInfiniteGridSize = True
		Grid.ItemsSource = DocTemplates
		Grid.ShowButtons = False
		Dim groupColumn As DocumentGridColumn = Grid.AddStringColumn("Group", QuataVik.Core.Resources.Group, 5)
		' ParCode holds the document type and stays hidden. StoreDocumentPrintTemplates reads it
		' back to know which parameter to write.
		Grid.AddStringColumn("ParCode", QuataVik.Accountant.BusinessObjects.Resources.Resources.EntPatternEditCParam, 50).Visible = False
		With Grid.AddStringColumn("ParCaption", QuataVik.Core.Resources.DocumentType, 255)
			.ReadOnly = True
		End With
		' The Cancel glyph is passed to the dropdown column together with its other arguments. The
		' column width is set to fit about 14 characters.
		Grid.AddDropDownColumn("NewValue", QuataVik.Core.Resources.PrintTemplate, 20, False, GlyphKind.Cancel).
		   Width = SizeCalculator.WidthForString(14)
		Grid.AllowAdd = False
		Grid.View.NavigationStyle = GridViewNavigationStyle.Cell
		Grid.AllowDelete = False
		Grid.AllowDrop = False
		Grid.AllowDublicate = False
		' StoreDocumentPrintTemplates looks the grid up by this exact name, so renaming it breaks
		' saving.
		Grid.Name = "DocumentsPrintTemplates"
		Grid.Grid.GroupBy(groupColumn, False)
		groupColumn.Visible = False
		Grid.Grid.CollapseAllGroups()
		Grid.Grid.ExpandGroupRow(-1)
		AddHandler Grid.ClickDropDown, AddressOf GridClickDropDown

		PrintTemplates.Children.Add(Grid)

		bPrintTemplatesLoaded = True
	End Sub

	''' <summary>
	''' Writes every row of the template grid back to the per-user print template parameter, whether
	''' or not it was changed. NewValue is normalized first: Nothing becomes an empty string and
	''' other text is trimmed, so " invoice " is stored as "invoice". The normalized value is also
	''' written back into the row.
	''' </summary>
	Public Sub StoreDocumentPrintTemplates()
		Dim grid As DocumentGridControl = TryCast(LogicalTreeHelper.FindLogicalNode(PrintTemplates, "DocumentsPrintTemplates"), DocumentGridControl)
		' ItemsSource is the DocTemplates list that FillPrintTemplates bound, so this iterates the
		' same row objects the user edited.
		Dim templates As List(Of DocPrintTemplateRow) = grid.ItemsSource
		For Each row As DocPrintTemplateRow In templates
			' ParCode is turned back into the document type that FillPrintTemplates stored in the
			' row.
			Dim doctype As BusinessObjects.DocumentType = row.ParCode
			If IsNothing(row.NewValue) Then
				row.NewValue = ""
			Else
				row.NewValue = row.NewValue.Trim()
			End If

			BOS.Params.PrintTemplate(doctype, BOS.UserId) = row.NewValue
		Next

	End Sub

	''' <summary>
	''' Returns the four fixed asset account settings as ParamAccs rows with an empty group label.
	''' </summary>
	Public Function InitFAAccList() As List(Of ParamAccs)
		Dim accList = New List(Of ParamAccs)

		accList.Add(New ParamAccs(BusinessObjects.ParamManager.FAPartnerAccPurID, FAPartnerAccPur, BOS.Params().FAPartnerAccPur, ""))
		accList.Add(New ParamAccs(BusinessObjects.ParamManager.FARECExpAccountID, FARECExpAccount, BOS.Params().FARECExpAccount, ""))
		accList.Add(New ParamAccs(BusinessObjects.ParamManager.FARVLBalAccountID, FARVLBalAccount, BOS.Params().FARVLBalAccount, ""))
		accList.Add(New ParamAccs(BusinessObjects.ParamManager.FAOFFPRTExpAccID, FAOFFPRTExpAccount, BOS.Params().FAOFFPRTExpAcc, ""))

		Return accList
	End Function

	''' <summary>
	''' Builds the wage panel from two layout groups. The first holds the calculation date with a
	''' date helper button, three tax percentages, the calculate-at-once flag, the rounding degree,
	''' two account dropdowns and a bold note. The second, a group box, holds the HR system switch
	''' and its note. Only administrators may edit the tax percentages and the rounding degree.
	''' </summary>
	Public Sub FillSalaryOptions()
		HelpID = "Options_Salary"
		If bSalaryParamsLoaded Then Return
		Dim ParamsGroup As LayoutGroup = CreateGroup(Orientation.Vertical, "", LayoutGroupView.Group, HorizontalAlignment.Stretch)
		Dim groupLine1 As LayoutGroup = CreateGroup(Orientation.Horizontal, "", LayoutGroupView.Group, HorizontalAlignment.Stretch)
		Dim CalcDateControl As LayoutItemWithRequired = AddDateControl(CalcDate, BOS.Params().WgCalcDate,
																	   True, "WgCalcDate", False, True)
		groupLine1.Children.Add(CalcDateControl)
		' The button is tied to the date editor inside the first layout item. The CalcDateControl
		' variable is then reused for the button's own item; the date item is already in
		' groupLine1, so it is not lost.
		Dim button As SpecialDateButton = New SpecialDateButton With {
			.DateControl = CalcDateControl.Content
		}
		CalcDateControl = New LayoutItemWithRequired With {
			.HorizontalAlignment = HorizontalAlignment.Left,
			.Content = button,
			.Margin = New Thickness(15, 0, 0, 0)
		}
		groupLine1.Children.Add(CalcDateControl)
		With ParamsGroup.Children
			.Add(groupLine1)
			.Add(AddCurrencyControl(IncomeTax, BOS.Params().WgIncomeTaxPercent, 5, 2, False,
									BOS.IsAdmin, "WgIncomeTaxPercent", True))
			.Add(AddCurrencyControl(EmployeeSocialTaxPercent, BOS.Params().WgEmployeeSocialTaxPercent, 5, 2,
									False, BOS.IsAdmin, "WgEmployeeSocialTaxPercent", True))
			.Add(AddCurrencyControl(EmployerSocialTaxPercent, BOS.Params().WgEmployerSocialTaxPercent, 5, 2,
									False, BOS.IsAdmin, "WgEmployerSocialTaxPercent", True))
			.Add(AddBoolControl(CalcSalaryAtOnce, BOS.Params().WgCalcSalaryAtOnce, True, "WgCalcAtOnce"))
			' The rounding degree spinner is limited to the range -2 to 2.
			.Add(AddSpinControl(QuataVik.Core.Resources.DegreeOfRound, BOS.Params().WgRoundDegree, BOS.IsAdmin, "WgRoundDegree", -2, 2))

			Dim ddEmployerSocialTaxAccount As LayoutItemWithRequired = AddDropDown(EmployerSocialTaxAccount,
																				   BOS.Params().WgEmployerSocialTaxExpenseAcc,
																				   True,
																				   "EmployerSocialTaxExpenseAcc",
																				   New ChartOfAccountsListDataView(
																				   True, BusinessObjects.Directories.ChartOfAccountsNodeType.All),
																				   False, LayoutItemLabelPosition.Left, Nothing)
			' ShowComment is turned off, so the dropdown shows only the account and not its
			' comment.
			CType(ddEmployerSocialTaxAccount.Content, DropDownControl).ShowComment = False
			.Add(ddEmployerSocialTaxAccount)

			' The variable is reused for the transit account dropdown. This is safe because the
			' previous dropdown was already added on the line above.
			ddEmployerSocialTaxAccount = AddDropDown(MTComplTransitAccount, BOS.Params().TransitAccForVacCalc,
											   True,
											   "TransitAccForVacCalc",
											   New ChartOfAccountsListDataView(True, BusinessObjects.Directories.ChartOfAccountsNodeType.All), False, LayoutItemLabelPosition.Left, Nothing)
			CType(ddEmployerSocialTaxAccount.Content, DropDownControl).ShowComment = False
			.Add(ddEmployerSocialTaxAccount)

			' The note's bottom padding of 10 separates it from the next element.
			Dim TransitAccComment As LayoutItemWithRequired = New LayoutItemWithRequired With {.Name = "TransitAccComment", .Padding = New Thickness(10, 0, 0, 10)}
			TransitAccComment.Content = New TextBlock() With
				{
					.Text = VacEntriesTransitAccComment,
					.FontWeight = FontWeights.Bold,
					.TextWrapping = TextWrapping.Wrap
				}
			.Add(TransitAccComment)
		End With
		WagesPanel.Children.Add(ParamsGroup)

		ParamsGroup = CreateGroup(Orientation.Vertical, HRCalculation, LayoutGroupView.GroupBox,
								  HorizontalAlignment.Stretch)
		ParamsGroup.UseLayoutRounding = True
		With ParamsGroup.Children
			Dim UseHRSystem As LayoutItemWithRequired = New LayoutItemWithRequired
			' The checkbox is kept in the CE_UseHRSystem field, not in a local variable.
			CE_UseHRSystem = New CheckEdit With {
				.HorizontalAlignment = HorizontalAlignment.Left,
				.Name = "UseHRSystem",
				.IsChecked = BOS.Params().WgUseHRSystem
			}
			' Once the HR system is enabled, the checkbox and its layout item become read-only.
			' The setting can be switched on from this panel but not switched off. For example, if
			' WgUseHRSystem is True, the box shows checked and is locked. IsChecked is a nullable
			' Boolean, so Nothing counts as not checked here.
			If CE_UseHRSystem.IsChecked Then
				CE_UseHRSystem.IsReadOnly = True
				UseHRSystem.IsReadOnly = True
			End If
			UseHRSystem.Content = CE_UseHRSystem
			UseHRSystem.Label = QuataVik.Accountant.BusinessObjects.Resources.Resources.UseHRSystem
			.Add(UseHRSystem)
			Dim UseHRSystemInfo As LayoutItemWithRequired = New LayoutItemWithRequired With {.Name = "HRSystemUsageInfo"}
			UseHRSystemInfo.Content = New TextBlock() With
				{
					.Text = QuataVik.Accountant.BusinessObjects.Resources.Resources.HRSystemUsageInfo,
					.FontWeight = FontWeights.Bold,
					.TextWrapping = TextWrapping.Wrap
				}
			.Add(UseHRSystemInfo)
		End With
		WagesPanel.Children.Add(ParamsGroup)

		' The flag is set only after both groups are added to WagesPanel, so a failure part-way
		' through leaves the panel to be built again next time.
		bSalaryParamsLoaded = True
	End Sub

End Class
