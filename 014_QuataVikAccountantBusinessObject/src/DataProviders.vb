Imports QuataVik.Accountant.BusinessObjects.Common.CommonConst

''' <summary>
''' Factory for the data sources. Every Get method builds a new provider on each call and hands
''' it the one BusinessObjectsServer given at construction. Nothing is cached, so two calls
''' never return the same instance, and state set on one provider is not seen through another.
''' </summary>
Public Class DataProviders

	''' <summary>
	''' Assigned only in the constructor, so every provider from one factory shares the same
	''' server object.
	''' </summary>
	Private BOS As BusinessObjectsServer

#Region "Internal API"

	''' <summary>
	''' Friend, so only code in this assembly can create the factory. BOS is stored without a
	''' Nothing check and passed on unchanged to every provider.
	''' </summary>
	Friend Sub New(BOS As BusinessObjectsServer)
		' The Me. prefix is what separates the field from the parameter of the same name. VB names
		' are case-insensitive, so without it the parameter would be assigned to itself, the field
		' would stay Nothing, and every Get method below would hand Nothing to its provider.
		Me.BOS = BOS
	End Sub
#End Region


#Region "Directories API"

#Region "Common Directories DataProvider"
	''' <summary>
	''' TableName is passed to the provider exactly as given. This method does not check it for
	''' Nothing, empty or unknown names.
	''' </summary>
	Public Function GetCodeCaptionPairsDataProvider(TableName As String) As Directories.CodeCaptionPairsDataProvider
		' No lookup happens here. The provider is built directly from BOS and TableName, so a call
		' with "X" and a later call with "Y" give two separate providers over the same server
		' object.
		Return New Directories.CodeCaptionPairsDataProvider(BOS, TableName)
	End Function
	''' <summary>
	''' Callers see only CurrencyDataProviderBase. The concrete class built here can be swapped
	''' for another subclass of that base without touching callers, as long as none of them
	''' casts down.
	''' </summary>
	Public Function GetCurrencyDataProviderGE(Optional bWithOutNCC As Boolean = False, Optional CurrString As String = "", Optional SettlementAccount As String = "") As Core.Directories.CurrencyDataProviderBase
		' The three caller values go to the constructor after BOS, in the order they are declared.
		' A call such as GetCurrencyDataProviderGE(, "X") keeps bWithOutNCC at False, sets
		' CurrString to "X" and passes SettlementAccount at its default.
		Return New QuataVik.Accountant.BusinessObjects.Directories.CurrencyDataProvider(BOS, bWithOutNCC, CurrString, SettlementAccount)
	End Function
	''' <summary>
	''' Only the shared server object is passed. Whatever a caller later sets on the returned
	''' instance stays with that instance, because the next call builds a new one.
	''' </summary>
	Public Function GetChartOfAccountsDataProvider() As BusinessObjects.Directories.ChartOfAccountsDataProvider
		Return New BusinessObjects.Directories.ChartOfAccountsDataProvider(BOS)
	End Function
	''' <summary>
	''' Optional defaults are compiled into each calling assembly, so changing a default here
	''' reaches callers only after they are rebuilt. Parameter names also bind callers that use
	''' named arguments (Account:="..."), so renaming one breaks them.
	''' </summary>
	Public Function GetAccountsPartnersCurrenciesDataProvider(Content As BusinessObjects.Directories.EntriesDropDownContent,
															  Optional NodeType As BusinessObjects.Directories.ChartOfAccountsNodeType = BusinessObjects.Directories.ChartOfAccountsNodeType.Leaf,
															  Optional PartnerIdentType As Directories.ChartOfAccountsPartnerIdentType = Directories.ChartOfAccountsPartnerIdentType.All,
															  Optional Account As String = "",
															  Optional Partner As String = "",
															  Optional Currency As String = "",
															  Optional IsEnableKeyValuesDictionary As Boolean = False) As BusinessObjects.Directories.AccountsPartnersCurrenciesDataProvider
		' Seven caller values follow BOS in declaration order. Calling with only Content passes
		' Leaf, All, the three string defaults and False. A caller that needs only Currency has to
		' name it or skip the earlier slots with commas, since all three strings share one type
		' and a misplaced positional value still compiles.
		Return New BusinessObjects.Directories.AccountsPartnersCurrenciesDataProvider(BOS, Content, NodeType, PartnerIdentType, Account, Partner, Currency, IsEnableKeyValuesDictionary)
	End Function
	''' <summary>
	''' The two analytic group methods differ only in the class they build, and each hands over
	''' nothing but BOS. Which group a caller gets is fixed by the method chosen, not by an
	''' argument.
	''' </summary>
	Public Function GetAnalyticGroup1DataProvider() As BusinessObjects.Directories.AnalyticGroup1DataProvider
		Return New BusinessObjects.Directories.AnalyticGroup1DataProvider(BOS)
	End Function
	Public Function GetAnalyticGroup2DataProvider() As BusinessObjects.Directories.AnalyticGroup2DataProvider
		Return New BusinessObjects.Directories.AnalyticGroup2DataProvider(BOS)
	End Function
	''' <summary>
	''' ShowAsTree defaults to True, one of the few optional flags here that starts out on, so a
	''' caller wanting the other form must pass False. GetMTGroupDataProvider has the same two
	''' parameters and the same defaults.
	''' </summary>
	Public Function GetPartnerGroupDataProvider(Optional ParentAccount As String = "", Optional ShowAsTree As Boolean = True) As BusinessObjects.Directories.PartnerGroupDataProvider
		Return New BusinessObjects.Directories.PartnerGroupDataProvider(BOS, ParentAccount, ShowAsTree)
	End Function
	''' <summary>
	''' onlyB2BSupplierPartners is the only caller value forwarded. Leaving it out and passing False
	''' build providers with identical arguments.
	''' </summary>
	Public Function GetPartnersWithLogDataProvider(Optional onlyB2BSupplierPartners As Boolean = False) As BusinessObjects.Directories.PartnersWithLogDataProvider
		Return New BusinessObjects.Directories.PartnersWithLogDataProvider(BOS, onlyB2BSupplierPartners)
	End Function
	''' <summary>
	''' This has the same shape as GetMaterialsWithPricesDataProvider: one optional IsAddLogsColumns
	''' flag, default False, passed straight through.
	''' </summary>
	Public Function GetServicesWithPricesDataProvider(Optional IsAddLogsColumns As Boolean = False) As BusinessObjects.Directories.ServicesWithPricesDataProvider
		Return New BusinessObjects.Directories.ServicesWithPricesDataProvider(BOS, IsAddLogsColumns)
	End Function
	''' <summary>
	''' intPartID is required and passed without a range check, so 0 or a negative number reaches
	''' the provider as given.
	''' </summary>
	Public Function GetPartnerAccountsInBankDataProvider(intPartID As Integer) As BusinessObjects.Directories.PartnerAccountsInBankDataProvider
		Return New BusinessObjects.Directories.PartnerAccountsInBankDataProvider(BOS, intPartID)
	End Function
	''' <summary>
	''' All five values are required and forwarded in order. FHCode and DepCode are adjacent
	''' Strings, so swapping them in a positional call still compiles. mDate goes through with
	''' whatever time part the caller's Date carries.
	''' </summary>
	Public Function GetEmployeeOrdersDataProvider(DirectoryType As String,
												  EmplId As Integer,
												  FHCode As String,
												  DepCode As String,
												  mDate As Date) As BusinessObjects.Directories.EmployeeOrdersDataProvider
		Return New BusinessObjects.Directories.EmployeeOrdersDataProvider(BOS, DirectoryType, EmplId, FHCode, DepCode, mDate)
	End Function
	''' <summary>
	''' The method name says Locality while the class it builds is LocationDataProvider, so a search
	''' for one name will not turn up the other. sType's default is forwarded unchanged.
	''' </summary>
	Public Function GetLocalityDataProvider(Optional sType As String = "") As BusinessObjects.Directories.LocationDataProvider
		Return New BusinessObjects.Directories.LocationDataProvider(BOS, sType)
	End Function
	''' <summary>
	''' CurrCode and BankingMode are both optional Strings. A single positional argument sets only
	''' CurrCode, so BankingMode must be named or preceded by a comma to be set on its own.
	''' </summary>
	Public Function GetAccountInBanksDataProvider(Optional CurrCode As String = "", Optional BankingMode As String = "") As BusinessObjects.Directories.AccountInBanksDataProvider
		Return New BusinessObjects.Directories.AccountInBanksDataProvider(BOS, CurrCode, BankingMode)
	End Function
	''' <summary>
	''' CurrCode is the only filter value forwarded. Leaving it out passes the declared default, not
	''' Nothing.
	''' </summary>
	Public Function GetCashesDataProvider(Optional CurrCode As String = "") As BusinessObjects.Directories.CashesDataProvider
		Return New BusinessObjects.Directories.CashesDataProvider(BOS, CurrCode)
	End Function
	''' <summary>
	''' Both the return type and the constructed class use the short Directories path, which VB
	''' resolves from the enclosing namespace. Moving this class to another namespace can change
	''' what that path binds to.
	''' </summary>
	Public Function GetAccCorrsDataProvider() As Directories.AccCorrsDataProvider
		Return New Directories.AccCorrsDataProvider(BOS)
	End Function
	''' <summary>
	''' Only BOS is passed. Two callers of this method get separate instances, and nothing in this
	''' method links them beyond the shared server object.
	''' </summary>
	Public Function GetFormulasDataProvider() As BusinessObjects.Directories.FormulasDataProvider
		Return New BusinessObjects.Directories.FormulasDataProvider(BOS)
	End Function
	Public Function GetPatternsDataProvider() As BusinessObjects.Directories.PatternsDataProvider
		Return New BusinessObjects.Directories.PatternsDataProvider(BOS)
	End Function
#End Region

#Region "Accounting Directories DataProvider"

	''' <summary>
	''' ParentAccount's default and ShowAsTree as True are forwarded after BOS, matching
	''' GetPartnerGroupDataProvider.
	''' </summary>
	Public Function GetMTGroupDataProvider(Optional ParentAccount As String = "", Optional ShowAsTree As Boolean = True) As BusinessObjects.Directories.MTGroupDataProvider
		Return New BusinessObjects.Directories.MTGroupDataProvider(BOS, ParentAccount, ShowAsTree)
	End Function
	Public Function GetPartnersItemsDataProvider() As BusinessObjects.Directories.PartnersItemsDataProvider
		Return New BusinessObjects.Directories.PartnersItemsDataProvider(BOS)
	End Function
	''' <summary>
	''' IsAddLogsColumns defaults to False and is forwarded unchanged, matching
	''' GetServicesWithPricesDataProvider.
	''' </summary>
	Public Function GetMaterialsWithPricesDataProvider(Optional IsAddLogsColumns As Boolean = False) As BusinessObjects.Directories.MaterialsWithPricesDataProvider
		Return New BusinessObjects.Directories.MaterialsWithPricesDataProvider(BOS, IsAddLogsColumns)
	End Function
	Public Function GetStoragesDataProvider() As BusinessObjects.Directories.StoragesDataProvider
		Return New BusinessObjects.Directories.StoragesDataProvider(BOS)
	End Function
	Public Function GetQntUnitsDataProvider() As BusinessObjects.Directories.QntUnitsDataProvider
		Return New BusinessObjects.Directories.QntUnitsDataProvider(BOS)
	End Function
	''' <summary>
	''' intMTDestID is required and has no default, so every caller must supply one. It is forwarded
	''' without validation.
	''' </summary>
	Public Function GetMTComplectsPartsDataProvider(intMTDestID As Integer) As BusinessObjects.Directories.MTComplectsPartsDataProvider
		Return New BusinessObjects.Directories.MTComplectsPartsDataProvider(BOS, intMTDestID)
	End Function
	''' <summary>
	''' Both values are required and forwarded together. This method does not check that
	''' intServOrMTID fits the kind chosen by IsServicePriceList, so a mismatched pair raises no
	''' error here.
	''' </summary>
	Public Function GetPriceListsDataProvider(IsServicePriceList As Boolean, intServOrMTID As Integer) As BusinessObjects.Directories.PriceListsDataProvider
		Return New BusinessObjects.Directories.PriceListsDataProvider(BOS, IsServicePriceList, intServOrMTID)
	End Function
	Public Function GetComplectsDataProvider() As BusinessObjects.Directories.ComplectsDataProvider
		Return New BusinessObjects.Directories.ComplectsDataProvider(BOS)
	End Function
	''' <summary>
	''' This method and the next two sit under the accounting directories label but build report and
	''' InternetBank classes. The region label does not affect what is built.
	''' </summary>
	Public Function GetPayOrdJournalDataProvider() As BusinessObjects.Reports.PayOrdJournalDataProvider
		Return New BusinessObjects.Reports.PayOrdJournalDataProvider(BOS)
	End Function
	Public Function GetWgOperPaymentsFromAccDataProvider() As Reports.WgOperPaymentsFromAccDataProvider
		Return New Reports.WgOperPaymentsFromAccDataProvider(BOS)
	End Function
	Public Function GetCorrespondentDocumentDataProvider() As InternetBank.CorrespondentDocumentDataProvider
		Return New InternetBank.CorrespondentDocumentDataProvider(BOS)
	End Function

#End Region

#Region "Directories - Inner DataProvider"
	''' <summary>
	''' Each of the four methods in this region forwards only BOS.
	''' </summary>
	Public Function GetQWOperationsDataProviderInnerDir() As BusinessObjects.DirectoriesInner.QWOperationsDataProvider
		Return New BusinessObjects.DirectoriesInner.QWOperationsDataProvider(BOS)
	End Function
	''' <summary>
	''' The method name contains Check while the class it builds, AvailabilityMinQtysDataProvider,
	''' does not, so search by both names.
	''' </summary>
	Public Function GetAvailabilityMinQtysCheckDataProvider() As BusinessObjects.DirectoriesInner.AvailabilityMinQtysDataProvider
		Return New BusinessObjects.DirectoriesInner.AvailabilityMinQtysDataProvider(BOS)
	End Function
	Public Function GetMaterialReportsDataProviderInnerDir() As BusinessObjects.DirectoriesInner.MaterialReportsDataProvider
		Return New BusinessObjects.DirectoriesInner.MaterialReportsDataProvider(BOS)
	End Function
	Public Function GetPartnerReportsDataProviderInnerDir() As BusinessObjects.DirectoriesInner.PartnerReportsDataProvider
		Return New BusinessObjects.DirectoriesInner.PartnerReportsDataProvider(BOS)
	End Function
#End Region

#Region "Human Resources Directories DataProvider"
	''' <summary>
	''' Only BOS is passed. Unlike the services and materials methods, there is no flag for log
	''' columns.
	''' </summary>
	Public Function GetEmployeesWithLogDataProvider() As BusinessObjects.Directories.EmployeesWithLogDataProvider
		Return New BusinessObjects.Directories.EmployeesWithLogDataProvider(BOS)
	End Function
	''' <summary>
	''' TableName goes to the provider unchecked, as in GetCodeCaptionPairsDataProvider.
	''' </summary>
	Public Function GetTaxDeductionScaleDataProvider(TableName As String) As Directories.TaxDeductionScaleDataProvider
		' The return type is spelled with the short Directories path while the constructed class
		' uses the BusinessObjects.Directories path. A namespace move must keep both spellings
		' pointing at the same class for the Return to convert.
		Return New BusinessObjects.Directories.TaxDeductionScaleDataProvider(BOS, TableName)
	End Function
	''' <summary>
	''' IncludeDailyTabel defaults to True, so a bare call forwards True and callers must pass False
	''' to change it.
	''' </summary>
	Public Function GetWTabelsDataProvider(Optional IncludeDailyTabel As Boolean = True) As BusinessObjects.Directories.WTabelsDataProvider
		Return New BusinessObjects.Directories.WTabelsDataProvider(BOS, IncludeDailyTabel)
	End Function
	Public Function GetWFeesHoldsDataProvider(FeesHoldsDirectoryType As String, WithOutTabelFH As Boolean,
											   Optional Show948 As Boolean = False) As BusinessObjects.Directories.WFeesHoldsDataProvider
		' FeesHoldsDirectoryType and WithOutTabelFH are required and only Show948 is optional. A
		' call with two arguments forwards Show948 as False.
		Return New BusinessObjects.Directories.WFeesHoldsDataProvider(BOS, FeesHoldsDirectoryType, WithOutTabelFH, Show948)
	End Function
#End Region

#End Region

#Region "Real Estate Directories API"
	''' <summary>
	''' ShortMode defaults to True, so GetFAInvNumsDataProvider() and GetFAInvNumsDataProvider(True)
	''' pass identical arguments. Only an explicit False changes what is forwarded.
	''' </summary>
	Public Function GetFAInvNumsDataProvider(Optional ShortMode As Boolean = True) As BusinessObjects.Directories.FAInvNumsDataProvider
		Return New BusinessObjects.Directories.FAInvNumsDataProvider(BOS, ShortMode)
	End Function
	''' <summary>
	''' The FA groups and FA initial values methods both take BOS only.
	''' </summary>
	Public Function GetFAGroupsDataProvider() As BusinessObjects.Directories.FAGroupsDataProvider
		Return New BusinessObjects.Directories.FAGroupsDataProvider(BOS)
	End Function
	Public Function GetFAInitValuesDataProvider() As BusinessObjects.Directories.FAInitValuesDataProvider
		Return New BusinessObjects.Directories.FAInitValuesDataProvider(BOS)
	End Function

#End Region

#Region "Admin Directories API"
	''' <summary>
	''' Only BOS is passed, unlike GetUserAccessDataProvider, which adds a user ID and an access
	''' tree.
	''' </summary>
	Public Function GetUsersDataProvider() As BusinessObjects.Directories.UsersDataProvider
		Return New BusinessObjects.Directories.UsersDataProvider(BOS)
	End Function
	''' <summary>
	''' ServerName is a required String forwarded unchanged alongside BOS, and ShowAccMaster
	''' defaults to False.
	''' </summary>
	Public Function GetDatabasesDataProvider(ServerName As String, Optional ShowAccMaster As Boolean = False) As BusinessObjects.Directories.DatabasesDataProvider
		Return New BusinessObjects.Directories.DatabasesDataProvider(BOS, ServerName, ShowAccMaster)
	End Function
	''' <summary>
	''' The return type and the constructed class both come from Core.Directories rather than
	''' BusinessObjects, as does the user access provider below.
	''' </summary>
	Public Function GetBackupsDataProvider() As Core.Directories.BackupsDataProvider
		Return New Core.Directories.BackupsDataProvider(BOS)
	End Function
	''' <summary>
	''' UserID is Int16, so a caller holding an Integer ID has to narrow it. Values above 32767
	''' cannot be passed.
	''' </summary>
	Public Function GetUserAccessDataProvider(UserID As Int16,
											  AccessTree As Generic.Dictionary(Of Short, Core.AsNavigationTreeNode)) As Core.Directories.UserAccessDataProvider
		' AccessTree is a reference type. This method hands over the caller's dictionary reference
		' and makes no copy of its own.
		Return New Core.Directories.UserAccessDataProvider(BOS, UserID, AccessTree)
	End Function
#End Region

#Region "General Ledger Reports API"

	Public Function GetTransactionsJournalDataProvider(Optional ByPartner As Boolean = False,  'Этот аргумент используется для отчета по партнерам(корреспондентам)
													   Optional DraftEntries As Boolean = False) As BusinessObjects.Reports.TransactionsJournalDataProvider
		' ByPartner and then DraftEntries are forwarded in that order, so a single positional True
		' sets only ByPartner.
		Return New BusinessObjects.Reports.TransactionsJournalDataProvider(BOS, ByPartner, DraftEntries)
	End Function
	Public Function GetDocumentsJournalDataProvider(ReportType As String,
													Optional IsReceivedTaxInvoices As Boolean = False,
													Optional IncludeWGPaymentsFromAcc As Boolean = False) As BusinessObjects.Reports.DocumentsJournalDataProvider
		' ReportType is required here, whereas GetDocumentTypesDataProviderInnerDir gives its
		' report type a default. The two flags are forwarded after it in declared order.
		Return New BusinessObjects.Reports.DocumentsJournalDataProvider(BOS, ReportType, IsReceivedTaxInvoices, IncludeWGPaymentsFromAcc)
	End Function
	''' <summary>
	''' Three adjacent Booleans. A positional call (False, True) sets only ByAnalytic1Rem.
	''' Swapping any two of them compiles cleanly but changes what existing callers get.
	''' </summary>
	Public Function GetAccountsInitialRemsDataProvider(Optional ByPartnerRem As Boolean = False,
													   Optional ByAnalytic1Rem As Boolean = False,
													   Optional ByAnalytic2Rem As Boolean = False,
													   Optional SyntheticAcc As String = "",
													   Optional PartnerID As Integer = 0) As BusinessObjects.Reports.AccountsInitialRemsDataProvider
		' As a worked call, GetAccountsInitialRemsDataProvider(True, , , "A", 7) forwards True,
		' False, False, "A", 7. When PartnerID is left out, 0 is passed through as is, with no
		' special handling in this method.
		Return New BusinessObjects.Reports.AccountsInitialRemsDataProvider(BOS, ByPartnerRem, ByAnalytic1Rem, ByAnalytic2Rem, SyntheticAcc, PartnerID)
	End Function
	''' <summary>
	''' Both analytic flags are required here, while GetAccountsInitialRemsDataProvider makes its
	''' flags of the same name optional with False defaults. The class built is
	''' AccRemByAnalyticsDataProvider, whose name does not match the method.
	''' </summary>
	Public Function GetAccountsAnalyticRemsDataProvider(ByAnalytic1Rem As Boolean, ByAnalytic2Rem As Boolean) As BusinessObjects.Reports.AccRemByAnalyticsDataProvider
		Return New BusinessObjects.Reports.AccRemByAnalyticsDataProvider(BOS, ByAnalytic1Rem, ByAnalytic2Rem)
	End Function
	''' <summary>
	''' When SelectedRows is left out, the provider receives Nothing, not an empty list. This
	''' method substitutes nothing.
	''' </summary>
	Public Function GetAnalyticRemsDataProvider(AnalyticNum As Int16,
												Optional RemRepCurr As Boolean = False,
												Optional SelectedRows As Generic.List(Of ListOfSelectedSyntheticAccAndAnalyticAndCurrCode) = Nothing) As BusinessObjects.Reports.AnalyticsRemainsDataProvider
		' AnalyticNum comes first, then RemRepCurr, which defaults to False, then SelectedRows.
		' All three are forwarded in that order.
		Return New BusinessObjects.Reports.AnalyticsRemainsDataProvider(BOS, AnalyticNum, RemRepCurr, SelectedRows)
	End Function
	Public Function GetAnalyticTurnOverDataProvider(AnalyticNum As Int16) As BusinessObjects.Reports.AnalyticsTurnOverDataProvider
		' AnalyticNum is the only value forwarded after BOS. There is no optional currency flag
		' here as there is in GetAnalyticRemsDataProvider.
		Return New BusinessObjects.Reports.AnalyticsTurnOverDataProvider(BOS, AnalyticNum)
	End Function

#End Region

#Region "Accounting Reports API"
	Public Function GetMTOperationsJournalDataProvider(Optional OnlyForTAccount As Boolean = False) As BusinessObjects.Reports.MTOperationsJournalDataProvider
		' OnlyForTAccount defaults to False, so a bare call forwards False.
		Return New BusinessObjects.Reports.MTOperationsJournalDataProvider(BOS, OnlyForTAccount)
	End Function
	Public Function GetMTAnalyticSyntheticCheckDataProvider(CheckByAnalyse As Boolean) As BusinessObjects.Reports.MTAnalyticSyntheticCheckDataProvider
		' CheckByAnalyse is required, so there is no default for callers to rely on.
		Return New BusinessObjects.Reports.MTAnalyticSyntheticCheckDataProvider(BOS, CheckByAnalyse)
	End Function
	Public Function GetMTAvailabilityListDataProvider(dDate As Date, Storage As String, Optional PriceListType As String = "") As BusinessObjects.Reports.MTAvailabilityListDataProvider
		' dDate and Storage are required and PriceListType is optional. dDate is forwarded with
		' any time part it carries, and Storage is not checked for Nothing.
		Return New BusinessObjects.Reports.MTAvailabilityListDataProvider(BOS, dDate, Storage, PriceListType)
	End Function
	Public Function GetQWAvailabilityDataProvider() As BusinessObjects.Reports.QWAvailabilityDataProvider
		' Only BOS is passed, unlike GetQWAvailabilityListDataProvider, which needs dDate, FADep
		' and EmplCode.
		Return New BusinessObjects.Reports.QWAvailabilityDataProvider(BOS)
	End Function
	Public Function GetQWAvailabilityListDataProvider(dDate As Date, FADep As String, EmplCode As String) As BusinessObjects.Reports.QWAvailabilityListDataProvider
		' Three required values are forwarded in order. FADep and EmplCode are adjacent Strings,
		' so a positional swap still compiles.
		Return New BusinessObjects.Reports.QWAvailabilityListDataProvider(BOS, dDate, FADep, EmplCode)
	End Function
	Public Function GetQWTurnOversDataProvider() As BusinessObjects.Reports.QWTurnOversDataProvider
		Return New BusinessObjects.Reports.QWTurnOversDataProvider(BOS)
	End Function
	Public Function GetQWOperationsJournalDataProvider() As BusinessObjects.Reports.QWOperationsJournalDataProvider
		Return New BusinessObjects.Reports.QWOperationsJournalDataProvider(BOS)
	End Function
	Public Function GetMTCostCalculationDataProvider() As BusinessObjects.Reports.MTIncomeCostCalculationDataProvider
		' The method name says MTCostCalculation while the class built is
		' MTIncomeCostCalculationDataProvider, so searching by one name will not find the other.
		Return New BusinessObjects.Reports.MTIncomeCostCalculationDataProvider(BOS)
	End Function

#End Region

	''' <summary>
	''' SelectedRows left out arrives at the provider as Nothing.
	''' </summary>
	Public Function GetHROperationsJournalDataProvider(Optional SelectedRows As List(Of Integer) = Nothing) As Reports.HROperationsJournalDataProvider
		' The second constructor argument is fixed at False here, so no caller of this method
		' can choose it. Only the selected rows are passed through.
		Return New Reports.HROperationsJournalDataProvider(BOS, False, SelectedRows)
	End Function

	Public Function GetWEditEntriesDataProvider(EmplID As Integer) As Reports.WEditEntriesDataProvider
		' EmplID is required and forwarded unchecked.
		Return New Reports.WEditEntriesDataProvider(BOS, EmplID)
	End Function
	''' <summary>
	''' SelectedRows left out arrives at the provider as Nothing, not as an empty list.
	''' </summary>
	Public Function GetWChessDataProvider(Optional SelectedRows As List(Of Integer) = Nothing) As Reports.WChessDataProvider
		Return New Reports.WChessDataProvider(BOS, SelectedRows)
	End Function


	Public Function GetDocLogsDataProvider() As BusinessObjects.Reports.DocLogsDataProvider
		' Only BOS is passed.
		Return New BusinessObjects.Reports.DocLogsDataProvider(BOS)
	End Function

#Region "Directories - Inner DataProvider"

	Public Function GetSyntheticAccountsTypesDataProviderInnerDir(Optional bShowShortName As Boolean = False) As DirectoriesInner.SyntheticAccountsTypesDataProvider
		' bShowShortName defaults to False here, as it does in the document type, tax invoice type
		' and WG contract methods below.
		Return New BusinessObjects.DirectoriesInner.SyntheticAccountsTypesDataProvider(BOS, bShowShortName)
	End Function
	Public Function GetSyntheticAccountsBalanceTypesDataProviderInnerDir() As DirectoriesInner.SyntheticAccountsBalanceTypesDataProvider
		Return New BusinessObjects.DirectoriesInner.SyntheticAccountsBalanceTypesDataProvider(BOS)
	End Function
	Public Function GetReportCurrsDataProviderInnerDir() As DirectoriesInner.ReportCurrsDataProvider
		' These inner directory methods take BOS only, and each call builds a separate instance.
		Return New BusinessObjects.DirectoriesInner.ReportCurrsDataProvider(BOS)
	End Function
	Public Function GetManagerPositionsDataProviderInnerDir() As DirectoriesInner.ManagerPositionsDataProvider
		Return New BusinessObjects.DirectoriesInner.ManagerPositionsDataProvider(BOS)
	End Function
	Public Function GetChiefAccPositionsDataProviderInnerDir() As DirectoriesInner.ChiefAccPositionsDataProvider
		Return New BusinessObjects.DirectoriesInner.ChiefAccPositionsDataProvider(BOS)
	End Function
	Public Function GetMaritalStatusDataProviderInnerDir() As DirectoriesInner.MaritalStatusDataProvider
		Return New BusinessObjects.DirectoriesInner.MaritalStatusDataProvider(BOS)
	End Function
	Public Function GetCBImportedDocTypesDataProviderInnerDir() As DirectoriesInner.CBImportedDocTypesDataProvider
		Return New BusinessObjects.DirectoriesInner.CBImportedDocTypesDataProvider(BOS)
	End Function
	Public Function GetBankingModesDataProviderInnerDir() As DirectoriesInner.BankingModesDataProvider
		Return New BusinessObjects.DirectoriesInner.BankingModesDataProvider(BOS)
	End Function
	''' <summary>
	''' Unlike GetDocumentsJournalDataProvider, the report type here defaults to "DOCUMENT". A
	''' caller pairing this type list with a journal has to pass the same report type and flags
	''' to both, since nothing here keeps the two in step.
	''' </summary>
	Public Function GetDocumentTypesDataProviderInnerDir(Optional bShowShortName As Boolean = False, Optional sReportType As String = "DOCUMENT", Optional IsReceivedTaxInvoice As Boolean = False, Optional IncludeWGPaymentsFromAcc As Boolean = False) As DirectoriesInner.DocumentTypesDataProvider
		' A bare call forwards False, "DOCUMENT", False, False after BOS, in the order declared.
		Return New BusinessObjects.DirectoriesInner.DocumentTypesDataProvider(BOS, bShowShortName, sReportType, IsReceivedTaxInvoice, IncludeWGPaymentsFromAcc)
	End Function
	Public Function GetMTOperationsDataProviderInnerDir(Optional bForSalesJornalRep As Boolean = False) As DirectoriesInner.MTOperationsDataProvider
		' bForSalesJornalRep defaults to False and is the only value forwarded.
		Return New BusinessObjects.DirectoriesInner.MTOperationsDataProvider(BOS, bForSalesJornalRep)
	End Function
	Public Function GetMTExpenseMethodsDataProviderInnerDir() As DirectoriesInner.MTExpenseMethodsDataProvider
		Return New BusinessObjects.DirectoriesInner.MTExpenseMethodsDataProvider(BOS)
	End Function
	Public Function GetInvoiceRowTypesDataProviderInnerDir(Optional InvType As InvoiceTypes = InvoiceTypes.Invoice) As DirectoriesInner.InvoiceRowTypesDataProvider
		' InvType defaults to InvoiceTypes.Invoice, so any other member of that enum must be
		' passed explicitly.
		Return New BusinessObjects.DirectoriesInner.InvoiceRowTypesDataProvider(BOS, InvType)
	End Function
	Public Function GetReconciliationAccTypesDataProviderInnerDir() As DirectoriesInner.ReconciliationAccTypesDataProvider
		Return New BusinessObjects.DirectoriesInner.ReconciliationAccTypesDataProvider(BOS)
	End Function
	Public Function GetVATTypesDataProviderInnerDir() As DirectoriesInner.VATTypesDataProvider
		Return New BusinessObjects.DirectoriesInner.VATTypesDataProvider(BOS)
	End Function
	Public Function GetVATShortTypesDataProviderInnerDir(Optional isRetail As Boolean = False) As DirectoriesInner.VATShortTypesDataProvider
		' isRetail defaults to False and is the only value forwarded.
		Return New BusinessObjects.DirectoriesInner.VATShortTypesDataProvider(BOS, isRetail)
	End Function
	Public Function GetMTIncomeTypesDataProviderInnerDir(Optional IsIncludeAdvanceHolder As Boolean = True) As DirectoriesInner.MTIncomeTypesDataProvider
		' IsIncludeAdvanceHolder defaults to True, so leaving it out forwards True and only an
		' explicit False changes it.
		Return New BusinessObjects.DirectoriesInner.MTIncomeTypesDataProvider(BOS, IsIncludeAdvanceHolder)
	End Function
	Public Function GetComplectPartTypesDataProviderInnerDir() As DirectoriesInner.ComplectPartTypesDataProvider
		Return New BusinessObjects.DirectoriesInner.ComplectPartTypesDataProvider(BOS)
	End Function
	Public Function GetMTRvlNewPriceFormationMethodsDataProvider() As DirectoriesInner.MTRvlNewPriceFormationMethodsDataProviderInnerDir
		' The method name lacks the InnerDir suffix while the class name carries it. The next two
		' methods do the same, and their class names also differ from their method names.
		Return New BusinessObjects.DirectoriesInner.MTRvlNewPriceFormationMethodsDataProviderInnerDir(BOS)
	End Function
	Public Function GetMTOverheadExpDistributionTypesDataProvider() As BusinessObjects.DirectoriesInner.MTOverheadExpDistrTypesInnerDir
		Return New BusinessObjects.DirectoriesInner.MTOverheadExpDistrTypesInnerDir(BOS)
	End Function
	Public Function GetMTRvlDistributionBasesDataProvider(Optional bForOverHeadExp As Boolean = False) As BusinessObjects.DirectoriesInner.MTRvlDistrSumByTypesInnerDir
		' bForOverHeadExp is the only value forwarded and defaults to False.
		Return New BusinessObjects.DirectoriesInner.MTRvlDistrSumByTypesInnerDir(BOS, bForOverHeadExp)
	End Function
	Public Function GetPriceListTypesDataProviderInnerDir(Optional bForMTMove As Boolean = False) As DirectoriesInner.PriceListTypesDataProvider
		' bForMTMove defaults to False and is forwarded unchanged.
		Return New BusinessObjects.DirectoriesInner.PriceListTypesDataProvider(BOS, bForMTMove)
	End Function
	Public Function GetSubTotalTypesDataProviderInnerDir(Optional bForQW As Boolean = False) As DirectoriesInner.SubTotalTypesDataProvider
		' bForQW defaults to False and is forwarded unchanged.
		Return New BusinessObjects.DirectoriesInner.SubTotalTypesDataProvider(BOS, bForQW)
	End Function
	Public Function GetCodeCaptionReivewOptionDataProviderInnerDir() As DirectoriesInner.CodeCaptionReviewOptionDataProvider
		Return New BusinessObjects.DirectoriesInner.CodeCaptionReviewOptionDataProvider(BOS)
	End Function
	Public Function GetMTCodeCaptionReivewOptionDataProviderInnerDir() As DirectoriesInner.MTCodeCaptionReviewOptionDataProvider
		Return New BusinessObjects.DirectoriesInner.MTCodeCaptionReviewOptionDataProvider(BOS)
	End Function
	Public Function GetPartnerSubTotalTypesDataProviderInnerDir() As DirectoriesInner.PartnerSubTotalTypesDataProvider
		' Only BOS is passed, unlike the analytics version below, which also takes an analytic
		' number.
		Return New BusinessObjects.DirectoriesInner.PartnerSubTotalTypesDataProvider(BOS)
	End Function
	''' <summary>
	''' AnalyticNumber is Int16, so an Integer value must be narrowed by the caller before the
	''' call.
	''' </summary>
	Public Function GetAnalyticsSubTotalTypesDataProviderInnerDir(AnalyticNumber As Int16) As DirectoriesInner.AnalyticsSubTotalTypesDataProvider
		Return New BusinessObjects.DirectoriesInner.AnalyticsSubTotalTypesDataProvider(BOS, AnalyticNumber)
	End Function
	Public Function GetTaxInvExportFormsDataProviderInnerDir() As DirectoriesInner.TaxInvExportFormsDataProvider
		Return New BusinessObjects.DirectoriesInner.TaxInvExportFormsDataProvider(BOS)
	End Function
	Public Function GetTaxInvoiceTypesDataProviderInnerDir(Optional bShowShortName As Boolean = False, Optional bShowAccDoc As Boolean = False) As DirectoriesInner.TaxInvoiceTypesDataProvider
		' Two Boolean flags, both defaulting to False. A single positional True sets only
		' bShowShortName.
		Return New BusinessObjects.DirectoriesInner.TaxInvoiceTypesDataProvider(BOS, bShowShortName, bShowAccDoc)
	End Function
	''' <summary>
	''' Three Boolean switches with mixed defaults. A positional call with one argument, (True),
	''' yields True, True, True, while (False, False) yields False, False, True. Reordering them
	''' would silently change every positional caller without a compile error.
	''' </summary>
	Public Function GetDocumentStatesTypesDataProviderInnerDir(Optional IsIncludeDeleted As Boolean = False, Optional IsIncludeProcessed As Boolean = True,
															   Optional IsIncludeDraft As Boolean = True) As DirectoriesInner.DocumentStatesTypesDataProvider
		Return New BusinessObjects.DirectoriesInner.DocumentStatesTypesDataProvider(BOS, IsIncludeDeleted, IsIncludeProcessed, IsIncludeDraft)
	End Function
	Public Function GetTaxInvoiceFormsDataProviderInnerDir() As DirectoriesInner.TaxInvoiceFormsDataProvider
		Return New BusinessObjects.DirectoriesInner.TaxInvoiceFormsDataProvider(BOS)
	End Function
	Public Function GetECRPrintModesProviderInnerDir() As DirectoriesInner.ECRPrintModesProvider
		Return New BusinessObjects.DirectoriesInner.ECRPrintModesProvider(BOS)
	End Function
	Public Function GetASECRCheckItemCodesProviderInnerDir() As DirectoriesInner.ASECRCheckItemCodesProvider
		Return New BusinessObjects.DirectoriesInner.ASECRCheckItemCodesProvider(BOS)
	End Function
	Public Function GetASECRCheckItemNamesProviderInnerDir() As DirectoriesInner.ASECRCheckItemNamesProvider
		Return New BusinessObjects.DirectoriesInner.ASECRCheckItemNamesProvider(BOS)
	End Function
	Public Function GetRSGEExportAsItemCodesProviderInnerDir() As DirectoriesInner.RSGEExportAsMaterialCodesProvider
		Return New BusinessObjects.DirectoriesInner.RSGEExportAsMaterialCodesProvider(BOS)
	End Function
	Public Function GetRSGEExportAsItemNamesProviderInnerDir() As DirectoriesInner.RSGEExportAsMaterialNamesProvider
		Return New BusinessObjects.DirectoriesInner.RSGEExportAsMaterialNamesProvider(BOS)
	End Function
	''' <summary>
	''' This method and the four after it each forward only BOS, so the caller chooses no value for
	''' them.
	''' </summary>
	Public Function GetAvailableCOMPortsProviderInnerDir() As DirectoriesInner.AvailableCOMPortsProvider
		Return New BusinessObjects.DirectoriesInner.AvailableCOMPortsProvider(BOS)
	End Function
	Public Function GetBaudRatesProviderInnerDir() As DirectoriesInner.BaudRatesProvider
		Return New BusinessObjects.DirectoriesInner.BaudRatesProvider(BOS)
	End Function
	Public Function GetDataBitesProviderInnerDir() As DirectoriesInner.DataBitesProvider
		Return New BusinessObjects.DirectoriesInner.DataBitesProvider(BOS)
	End Function
	Public Function GetParitiesProviderInnerDir() As DirectoriesInner.ParitiesProvider
		Return New BusinessObjects.DirectoriesInner.ParitiesProvider(BOS)
	End Function
	Public Function GetStopBitesProviderInnerDir() As DirectoriesInner.StopBitesProvider
		Return New BusinessObjects.DirectoriesInner.StopBitesProvider(BOS)
	End Function
	Public Function GetFamilyMembersTypesDataProviderInnerDir() As DirectoriesInner.FamilyMembersDataProvider
		' The method name says FamilyMembersTypes while the class is FamilyMembersDataProvider.
		Return New BusinessObjects.DirectoriesInner.FamilyMembersDataProvider(BOS)
	End Function
	Public Function GetMonthsDataProviderInnerDir(Optional bShowMonths As Boolean = True, Optional bShowQrt As Boolean = False) As DirectoriesInner.MonthsDataProvider
		' A bare call forwards True, False. GetMonthsDataProviderInnerDir(, True) forwards True,
		' True. (False, False) forwards both as False, and this method does not reject that
		' combination.
		Return New BusinessObjects.DirectoriesInner.MonthsDataProvider(BOS, bShowMonths, bShowQrt)
	End Function
	Public Function GetBenefitTypesDataProviderInnerDir() As DirectoriesInner.BenefitTypesDataProvider
		Return New BusinessObjects.DirectoriesInner.BenefitTypesDataProvider(BOS)
	End Function
	Public Function GetAbsenceTypesDataProviderInnerDir() As DirectoriesInner.AbsenceTypesDataProvider
		Return New BusinessObjects.DirectoriesInner.AbsenceTypesDataProvider(BOS)
	End Function
	Public Function GetEmployeesStatusDataProviderInnerDir() As DirectoriesInner.EmployeesStatusDataProvider
		Return New BusinessObjects.DirectoriesInner.EmployeesStatusDataProvider(BOS)
	End Function
	Public Function GetWGContractsDataProviderInnerDir(Optional bShowShortName As Boolean = False) As DirectoriesInner.WGContractsDataProvider
		' bShowShortName defaults to False and is the only value forwarded.
		Return New BusinessObjects.DirectoriesInner.WGContractsDataProvider(BOS, bShowShortName)
	End Function
	Public Function GetIDDocTypesDataProviderInnerDir() As DirectoriesInner.IDDocTypesDataProvider
		' This method and the next take BOS only, so which ID document list a caller gets depends
		' solely on the method called.
		Return New BusinessObjects.DirectoriesInner.IDDocTypesDataProvider(BOS)
	End Function
	Public Function GetGEIDDocTypesDataProviderInnerDir() As DirectoriesInner.GEIDDocTypesDataProvider
		Return New BusinessObjects.DirectoriesInner.GEIDDocTypesDataProvider(BOS)
	End Function
	Public Function GetFeeHoldAverageWageModeDataProviderInnerDir() As BusinessObjects.DirectoriesInner.FeeHoldAverageWageModeDataProvider
		Return New BusinessObjects.DirectoriesInner.FeeHoldAverageWageModeDataProvider(BOS)
	End Function
	Public Function GetPensionParticipationTypeDataProviderInnerDir() As BusinessObjects.DirectoriesInner.PensionPartisipationTypeDataProvider
		Return New BusinessObjects.DirectoriesInner.PensionPartisipationTypeDataProvider(BOS)
	End Function
	Public Function GetIncomeTypesDataProviderInnerDir() As BusinessObjects.DirectoriesInner.IncomeTypesDataProvider
		Return New BusinessObjects.DirectoriesInner.IncomeTypesDataProvider(BOS)
	End Function
	Public Function GetPaidByTypesDataProviderInnerDir() As BusinessObjects.DirectoriesInner.PaidByTypesDataProvider
		Return New BusinessObjects.DirectoriesInner.PaidByTypesDataProvider(BOS)
	End Function
	Public Function GetFADocumentTypesDataProviderInnerDir() As BusinessObjects.DirectoriesInner.FADocTypeDataProvider
		' The method name says FADocumentTypes while the class built is FADocTypeDataProvider.
		Return New BusinessObjects.DirectoriesInner.FADocTypeDataProvider(BOS)
	End Function
	Public Function GetFACalculationsDataProviderInnerDir() As BusinessObjects.DirectoriesInner.FACalculationsDataProvider
		Return New BusinessObjects.DirectoriesInner.FACalculationsDataProvider(BOS)
	End Function
	Public Function GetFAGroupByListDataProviderInnerDir() As DirectoriesInner.FAGroupByListDataProvider
		Return New BusinessObjects.DirectoriesInner.FAGroupByListDataProvider(BOS)
	End Function
	Public Function GetFAStatesDataProviderInnerDir() As BusinessObjects.DirectoriesInner.FAStatesDataProvider
		Return New BusinessObjects.DirectoriesInner.FAStatesDataProvider(BOS)
	End Function
	Public Function GetFADocWordTemplateTypesDataProviderInnerDir() As DirectoriesInner.FADocWordTemplateTypesDataProvider
		Return New BusinessObjects.DirectoriesInner.FADocWordTemplateTypesDataProvider(BOS)
	End Function
	Public Function GetFAStockTakingWordTemplateTypesDataProviderInnerDir() As DirectoriesInner.FAStockTakingWordTemplatesDataProvider
		' The method name says WordTemplateTypes while the class built is
		' FAStockTakingWordTemplatesDataProvider.
		Return New BusinessObjects.DirectoriesInner.FAStockTakingWordTemplatesDataProvider(BOS)
	End Function
	Public Function GetFaTurnByOperReportDataProvider() As BusinessObjects.Reports.FATurnByOperReportDataProvider
		' From here to the end of the region, the methods build report classes even though the
		' region is labelled for inner directories.
		Return New BusinessObjects.Reports.FATurnByOperReportDataProvider(BOS)
	End Function
	Public Function GetFAByDepAndResPersReportDataProvider() As BusinessObjects.Reports.FAByDepAndResPersReportDataProvider
		Return New BusinessObjects.Reports.FAByDepAndResPersReportDataProvider(BOS)
	End Function
	Public Function GetFAAmortReportDataProvider() As BusinessObjects.Reports.FAAmortReportDataProvider
		Return New BusinessObjects.Reports.FAAmortReportDataProvider(BOS)
	End Function

	Public Function GetFACardFoldersDataProvider(Optional isGetCommentAndPassport As Boolean = False) As BusinessObjects.Reports.FACardFoldersDataProvider
		' isGetCommentAndPassport defaults to False and is the only value forwarded.
		Return New BusinessObjects.Reports.FACardFoldersDataProvider(BOS, isGetCommentAndPassport)
	End Function

	Public Function GetFAByOperReportDataProvider() As BusinessObjects.Reports.FAByOperReportDataProvider
		Return New BusinessObjects.Reports.FAByOperReportDataProvider(BOS)
	End Function
	Public Function GetFADetailsDocumentDataProvider() As BusinessObjects.Reports.FADetailsDocumentDataProvider
		Return New BusinessObjects.Reports.FADetailsDocumentDataProvider(BOS)
	End Function
	Public Function GetFANewDepCalcDataProvider(Details As Boolean) As BusinessObjects.Reports.FANewDepCalcReportDataProvider
		' Details is required. The class built adds Report to the name the method uses.
		Return New BusinessObjects.Reports.FANewDepCalcReportDataProvider(BOS, Details)
	End Function
#End Region

	Public Function GetImportedTransactionsDataProvider() As InternetBank.ImportedTransactionsDataProvider
		' This comes from the InternetBank namespace, like CorrespondentDocumentDataProvider
		' earlier, and both take BOS only.
		Return New InternetBank.ImportedTransactionsDataProvider(BOS)
	End Function

	Public Function GetBankTransactionsDataProvider() As BankTransactions.BankTransactionsDataProvider
		' The BankTransactions namespace is used only here, and only BOS is passed.
		Return New BankTransactions.BankTransactionsDataProvider(BOS)
	End Function

	Public Function GetGEIncomeTaxReportTypesProviderInnerDir() As DirectoriesInner.GeIncomeTaxReportTypesDataProvider
		' This sits outside any region and takes BOS only, even though its name ends in InnerDir
		' like the inner directory methods.
		Return New BusinessObjects.DirectoriesInner.GeIncomeTaxReportTypesDataProvider(BOS)
	End Function
End Class
