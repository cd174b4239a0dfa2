Namespace Resources

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "15.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Partial Public Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Public ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("QuataVik.Accountant.BusinessObjects.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Public Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Public ReadOnly Property Abort() As String
            Get
                Return ResourceManager.GetString("Abort", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Absences() As String
            Get
                Return ResourceManager.GetString("Absences", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AbsenceType() As String
            Get
                Return ResourceManager.GetString("AbsenceType", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AbsenceTypes() As String
            Get
                Return ResourceManager.GetString("AbsenceTypes", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccAndParentType() As String
            Get
                Return ResourceManager.GetString("AccAndParentType", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccCannotHaveEntryWithAnalytic1() As String
            Get
                Return ResourceManager.GetString("AccCannotHaveEntryWithAnalytic1", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccCannotHaveEntryWithAnalytic2() As String
            Get
                Return ResourceManager.GetString("AccCannotHaveEntryWithAnalytic2", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccCannotHaveRemWithAnalytic1() As String
            Get
                Return ResourceManager.GetString("AccCannotHaveRemWithAnalytic1", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccCannotHaveRemWithAnalytic2() As String
            Get
                Return ResourceManager.GetString("AccCannotHaveRemWithAnalytic2", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccClosingAccMustBeDifferent() As String
            Get
                Return ResourceManager.GetString("AccClosingAccMustBeDifferent", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccCorExists() As String
            Get
                Return ResourceManager.GetString("AccCorExists", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccCorr() As String
            Get
                Return ResourceManager.GetString("AccCorr", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccCorrs() As String
            Get
                Return ResourceManager.GetString("AccCorrs", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccCorrsCheck() As String
            Get
                Return ResourceManager.GetString("AccCorrsCheck", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccCorrsCheckSuccessful() As String
            Get
                Return ResourceManager.GetString("AccCorrsCheckSuccessful", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccDbCr() As String
            Get
                Return ResourceManager.GetString("AccDbCr", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccEntryAnalytic1NotExist() As String
            Get
                Return ResourceManager.GetString("AccEntryAnalytic1NotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccEntryAnalytic2NotExist() As String
            Get
                Return ResourceManager.GetString("AccEntryAnalytic2NotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccEntryPartNotExist() As String
            Get
                Return ResourceManager.GetString("AccEntryPartNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccessDenideForDoc() As String
            Get
                Return ResourceManager.GetString("AccessDenideForDoc", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccessDenied() As String
            Get
                Return ResourceManager.GetString("AccessDenied", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccessForUserToAllSubsystemsDenied() As String
            Get
                Return ResourceManager.GetString("AccessForUserToAllSubsystemsDenied", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccGroupRevaluation() As String
            Get
                Return ResourceManager.GetString("AccGroupRevaluation", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccGroupRevaluationShort() As String
            Get
                Return ResourceManager.GetString("AccGroupRevaluationShort", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccHasTurnOverWithMT() As String
            Get
                Return ResourceManager.GetString("AccHasTurnOverWithMT", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccHaveEntryNotDefCurr() As String
            Get
                Return ResourceManager.GetString("AccHaveEntryNotDefCurr", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccHaveEntryWithPart() As String
            Get
                Return ResourceManager.GetString("AccHaveEntryWithPart", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccHaveRemWithNotDefCurr() As String
            Get
                Return ResourceManager.GetString("AccHaveRemWithNotDefCurr", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccHaveRemWithPart() As String
            Get
                Return ResourceManager.GetString("AccHaveRemWithPart", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccInBankBankNotExist() As String
            Get
                Return ResourceManager.GetString("AccInBankBankNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccIsParentNoCurr() As String
            Get
                Return ResourceManager.GetString("AccIsParentNoCurr", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccIsParentNoPart() As String
            Get
                Return ResourceManager.GetString("AccIsParentNoPart", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccMustHaveEntryOnlyWithAnalytic1() As String
            Get
                Return ResourceManager.GetString("AccMustHaveEntryOnlyWithAnalytic1", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccMustHaveEntryOnlyWithAnalytic2() As String
            Get
                Return ResourceManager.GetString("AccMustHaveEntryOnlyWithAnalytic2", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccMustHaveRemOnlyWithAnalytic1() As String
            Get
                Return ResourceManager.GetString("AccMustHaveRemOnlyWithAnalytic1", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccMustHaveRemOnlyWithAnalytic2() As String
            Get
                Return ResourceManager.GetString("AccMustHaveRemOnlyWithAnalytic2", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccName() As String
            Get
                Return ResourceManager.GetString("AccName", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccNettingAccMustBeDifferent() As String
            Get
                Return ResourceManager.GetString("AccNettingAccMustBeDifferent", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccNoHaveEntryWithPart() As String
            Get
                Return ResourceManager.GetString("AccNoHaveEntryWithPart", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccNoHaveRemWithPart() As String
            Get
                Return ResourceManager.GetString("AccNoHaveRemWithPart", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccNotExist() As String
            Get
                Return ResourceManager.GetString("AccNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccOffBalance() As String
            Get
                Return ResourceManager.GetString("AccOffBalance", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccOffBalanceShort() As String
            Get
                Return ResourceManager.GetString("AccOffBalanceShort", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccOnBalance() As String
            Get
                Return ResourceManager.GetString("AccOnBalance", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccOnOffBalance() As String
            Get
                Return ResourceManager.GetString("AccOnOffBalance", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccordingToWGPayList() As String
            Get
                Return ResourceManager.GetString("AccordingToWGPayList", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccountAndParentValidate() As String
            Get
                Return ResourceManager.GetString("AccountAndParentValidate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Accounting() As String
            Get
                Return ResourceManager.GetString("Accounting", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccountIsNotExistChartOfAccounts() As String
            Get
                Return ResourceManager.GetString("AccountIsNotExistChartOfAccounts", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccountN() As String
            Get
                Return ResourceManager.GetString("AccountN", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccountOfPart() As String
            Get
                Return ResourceManager.GetString("AccountOfPart", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Accounts() As String
            Get
                Return ResourceManager.GetString("Accounts", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccountsMustByAnalytic1SameTime() As String
            Get
                Return ResourceManager.GetString("AccountsMustByAnalytic1SameTime", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccountsMustByAnalytic2SameTime() As String
            Get
                Return ResourceManager.GetString("AccountsMustByAnalytic2SameTime", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccountsMustByOffBalanceTypeSameTime() As String
            Get
                Return ResourceManager.GetString("AccountsMustByOffBalanceTypeSameTime", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccountsMustByPartSameTime() As String
            Get
                Return ResourceManager.GetString("AccountsMustByPartSameTime", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccountsNetting() As String
            Get
                Return ResourceManager.GetString("AccountsNetting", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccRemAnalytic1NotExist() As String
            Get
                Return ResourceManager.GetString("AccRemAnalytic1NotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccRemAnalytic2NotExist() As String
            Get
                Return ResourceManager.GetString("AccRemAnalytic2NotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccRemineZero() As String
            Get
                Return ResourceManager.GetString("AccRemineZero", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccRemPartNotExist() As String
            Get
                Return ResourceManager.GetString("AccRemPartNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccRevaluation() As String
            Get
                Return ResourceManager.GetString("AccRevaluation", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccRevaluationShort() As String
            Get
                Return ResourceManager.GetString("AccRevaluationShort", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccTypeBalance() As String
            Get
                Return ResourceManager.GetString("AccTypeBalance", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccTypes() As String
            Get
                Return ResourceManager.GetString("AccTypes", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccumulativGroup() As String
            Get
                Return ResourceManager.GetString("AccumulativGroup", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AccumulatorAcc() As String
            Get
                Return ResourceManager.GetString("AccumulatorAcc", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Active() As String
            Get
                Return ResourceManager.GetString("Active", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ActiveOrPassive() As String
            Get
                Return ResourceManager.GetString("ActiveOrPassive", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ActualSummaMustBePositiv() As String
            Get
                Return ResourceManager.GetString("ActualSummaMustBePositiv", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ActualSummMustBe0() As String
            Get
                Return ResourceManager.GetString("ActualSummMustBe0", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AddMaterials() As String
            Get
                Return ResourceManager.GetString("AddMaterials", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AddNewMT() As String
            Get
                Return ResourceManager.GetString("AddNewMT", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AddressLines() As String
            Get
                Return ResourceManager.GetString("AddressLines", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AddServices() As String
            Get
                Return ResourceManager.GetString("AddServices", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AddSubAccounts() As String
            Get
                Return ResourceManager.GetString("AddSubAccounts", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AfterReconstruction() As String
            Get
                Return ResourceManager.GetString("AfterReconstruction", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AimPass() As String
            Get
                Return ResourceManager.GetString("AimPass", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AllAccMustBeChanged() As String
            Get
                Return ResourceManager.GetString("AllAccMustBeChanged", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AllAccountIsAccumulate() As String
            Get
                Return ResourceManager.GetString("AllAccountIsAccumulate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AllAccReminesZero() As String
            Get
                Return ResourceManager.GetString("AllAccReminesZero", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AllDocumentsJournal() As String
            Get
                Return ResourceManager.GetString("AllDocumentsJournal", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AllowDiscountInPurchase() As String
            Get
                Return ResourceManager.GetString("AllowDiscountInPurchase", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AllowGroupDelete() As String
            Get
                Return ResourceManager.GetString("AllowGroupDelete", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AmountIsZero() As String
            Get
                Return ResourceManager.GetString("AmountIsZero", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Analytic1() As String
            Get
                Return ResourceManager.GetString("Analytic1", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Analytic1CodeIsNotExist() As String
            Get
                Return ResourceManager.GetString("Analytic1CodeIsNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Analytic1ColCaption() As String
            Get
                Return ResourceManager.GetString("Analytic1ColCaption", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Analytic1Remains() As String
            Get
                Return ResourceManager.GetString("Analytic1Remains", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Analytic1RemainsByDate() As String
            Get
                Return ResourceManager.GetString("Analytic1RemainsByDate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Analytic1TAccount() As String
            Get
                Return ResourceManager.GetString("Analytic1TAccount", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Analytic1TurnOverForDate() As String
            Get
                Return ResourceManager.GetString("Analytic1TurnOverForDate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Analytic1TurnOvers() As String
            Get
                Return ResourceManager.GetString("Analytic1TurnOvers", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Analytic2() As String
            Get
                Return ResourceManager.GetString("Analytic2", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Analytic2CodeIsNotExist() As String
            Get
                Return ResourceManager.GetString("Analytic2CodeIsNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Analytic2ColCaption() As String
            Get
                Return ResourceManager.GetString("Analytic2ColCaption", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Analytic2Remains() As String
            Get
                Return ResourceManager.GetString("Analytic2Remains", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Analytic2RemainsByDate() As String
            Get
                Return ResourceManager.GetString("Analytic2RemainsByDate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Analytic2TAccount() As String
            Get
                Return ResourceManager.GetString("Analytic2TAccount", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Analytic2TurnOverForDate() As String
            Get
                Return ResourceManager.GetString("Analytic2TurnOverForDate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Analytic2TurnOvers() As String
            Get
                Return ResourceManager.GetString("Analytic2TurnOvers", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AnalyticAcc() As String
            Get
                Return ResourceManager.GetString("AnalyticAcc", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AnalyticGroup1() As String
            Get
                Return ResourceManager.GetString("AnalyticGroup1", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AnalyticGroup1Short() As String
            Get
                Return ResourceManager.GetString("AnalyticGroup1Short", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AnalyticGroup2() As String
            Get
                Return ResourceManager.GetString("AnalyticGroup2", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AnalyticGroup2Short() As String
            Get
                Return ResourceManager.GetString("AnalyticGroup2Short", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AnalyticGroupChildrenExist() As String
            Get
                Return ResourceManager.GetString("AnalyticGroupChildrenExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AnalyticGroupRevaluation() As String
            Get
                Return ResourceManager.GetString("AnalyticGroupRevaluation", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AnalyticGroups() As String
            Get
                Return ResourceManager.GetString("AnalyticGroups", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AnalyticGroups1() As String
            Get
                Return ResourceManager.GetString("AnalyticGroups1", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AnalyticGroups2() As String
            Get
                Return ResourceManager.GetString("AnalyticGroups2", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AnalyticGroupsCount() As String
            Get
                Return ResourceManager.GetString("AnalyticGroupsCount", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AnalyticLable() As String
            Get
                Return ResourceManager.GetString("AnalyticLable", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AnalyticRemainsByDate() As String
            Get
                Return ResourceManager.GetString("AnalyticRemainsByDate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AnalyticReports() As String
            Get
                Return ResourceManager.GetString("AnalyticReports", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AnalyticRevaluation() As String
            Get
                Return ResourceManager.GetString("AnalyticRevaluation", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AnalyticRevaluationShort() As String
            Get
                Return ResourceManager.GetString("AnalyticRevaluationShort", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AnalyticsInitialRems() As String
            Get
                Return ResourceManager.GetString("AnalyticsInitialRems", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AnalyticSumm() As String
            Get
                Return ResourceManager.GetString("AnalyticSumm", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AndWord() As String
            Get
                Return ResourceManager.GetString("AndWord", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Appendix() As String
            Get
                Return ResourceManager.GetString("Appendix", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Apt() As String
            Get
                Return ResourceManager.GetString("Apt", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ArchivationClosingAccountsFirstPart() As String
            Get
                Return ResourceManager.GetString("ArchivationClosingAccountsFirstPart", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ArchivationClosingMTSecondPart() As String
            Get
                Return ResourceManager.GetString("ArchivationClosingMTSecondPart", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ArchivationClosingQWSecondPart() As String
            Get
                Return ResourceManager.GetString("ArchivationClosingQWSecondPart", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ArchivationCreatingMemOrders() As String
            Get
                Return ResourceManager.GetString("ArchivationCreatingMemOrders", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ArchivationDBCreation() As String
            Get
                Return ResourceManager.GetString("ArchivationDBCreation", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ArchivationDBNameDuplicate() As String
            Get
                Return ResourceManager.GetString("ArchivationDBNameDuplicate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ArchivationDeleteDocumentsFistPart() As String
            Get
                Return ResourceManager.GetString("ArchivationDeleteDocumentsFistPart", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ArchivationDeleteDocumentsSecondPart() As String
            Get
                Return ResourceManager.GetString("ArchivationDeleteDocumentsSecondPart", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ArchivationDeleteFromMTHIAndSalesFirstPart() As String
            Get
                Return ResourceManager.GetString("ArchivationDeleteFromMTHIAndSalesFirstPart", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ArchivationDeleteFromMTHIAndSalesSecondPart() As String
            Get
                Return ResourceManager.GetString("ArchivationDeleteFromMTHIAndSalesSecondPart", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ArchivationDeleteFromQWHFirstPart() As String
            Get
                Return ResourceManager.GetString("ArchivationDeleteFromQWHFirstPart", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ArchivationDeleteFromQWHSecondPart() As String
            Get
                Return ResourceManager.GetString("ArchivationDeleteFromQWHSecondPart", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ArchivationDeleteFromWEntriesFirstPart() As String
            Get
                Return ResourceManager.GetString("ArchivationDeleteFromWEntriesFirstPart", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ArchivationDeleteFromWEntriesSecondPart() As String
            Get
                Return ResourceManager.GetString("ArchivationDeleteFromWEntriesSecondPart", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ArchivationDeletePartiesFirstPart() As String
            Get
                Return ResourceManager.GetString("ArchivationDeletePartiesFirstPart", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ArchivationDeleteQWPartiesFirstPart() As String
            Get
                Return ResourceManager.GetString("ArchivationDeleteQWPartiesFirstPart", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ArchivationDeletingPartiesSecondPart() As String
            Get
                Return ResourceManager.GetString("ArchivationDeletingPartiesSecondPart", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ArchivationDeletingQWPartiesSecondPart() As String
            Get
                Return ResourceManager.GetString("ArchivationDeletingQWPartiesSecondPart", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ArchivationDeletingSalaryDocsFirstPart() As String
            Get
                Return ResourceManager.GetString("ArchivationDeletingSalaryDocsFirstPart", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ArchivationDeletingSalaryDocsSecondPart() As String
            Get
                Return ResourceManager.GetString("ArchivationDeletingSalaryDocsSecondPart", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ArchivationEmptyBaseISNForDocsBasedBeforeClosingDate() As String
            Get
                Return ResourceManager.GetString("ArchivationEmptyBaseISNForDocsBasedBeforeClosingDate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ArchivationExistsDocBasedBeforeClosingDate() As String
            Get
                Return ResourceManager.GetString("ArchivationExistsDocBasedBeforeClosingDate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ArchivationExistsNegativeMTRemainOnClosingDate() As String
            Get
                Return ResourceManager.GetString("ArchivationExistsNegativeMTRemainOnClosingDate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ArchivationFirstDBComment() As String
            Get
                Return ResourceManager.GetString("ArchivationFirstDBComment", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ArchivationFirstDBName() As String
            Get
                Return ResourceManager.GetString("ArchivationFirstDBName", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ArchivationFormingInitRemsSecondPart() As String
            Get
                Return ResourceManager.GetString("ArchivationFormingInitRemsSecondPart", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ArchivationFormingMTRemsSecondPart() As String
            Get
                Return ResourceManager.GetString("ArchivationFormingMTRemsSecondPart", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ArchivationFormingQWRemsSecondPart() As String
            Get
                Return ResourceManager.GetString("ArchivationFormingQWRemsSecondPart", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ArchivationFormingWGInitData() As String
            Get
                Return ResourceManager.GetString("ArchivationFormingWGInitData", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ArchivationIndexingSecondPart() As String
            Get
                Return ResourceManager.GetString("ArchivationIndexingSecondPart", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ArchivationMTQWRemDraftNotPermitted() As String
            Get
                Return ResourceManager.GetString("ArchivationMTQWRemDraftNotPermitted", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ArchivationResetingDocsEntryStates() As String
            Get
                Return ResourceManager.GetString("ArchivationResetingDocsEntryStates", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ArchivationResults() As String
            Get
                Return ResourceManager.GetString("ArchivationResults", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ArchivationSecondDBComment() As String
            Get
                Return ResourceManager.GetString("ArchivationSecondDBComment", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ArchivationSecondDBName() As String
            Get
                Return ResourceManager.GetString("ArchivationSecondDBName", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ArchivationStart() As String
            Get
                Return ResourceManager.GetString("ArchivationStart", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ArchivationStoringWGInitData() As String
            Get
                Return ResourceManager.GetString("ArchivationStoringWGInitData", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ArchivationSuccessful() As String
            Get
                Return ResourceManager.GetString("ArchivationSuccessful", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Archive() As String
            Get
                Return ResourceManager.GetString("Archive", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AssignMTCode() As String
            Get
                Return ResourceManager.GetString("AssignMTCode", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AtEmployer() As String
            Get
                Return ResourceManager.GetString("AtEmployer", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AtNationBudget() As String
            Get
                Return ResourceManager.GetString("AtNationBudget", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AutoFeeExists() As String
            Get
                Return ResourceManager.GetString("AutoFeeExists", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Automatically() As String
            Get
                Return ResourceManager.GetString("Automatically", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AvailableCOMPorts() As String
            Get
                Return ResourceManager.GetString("AvailableCOMPorts", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AvailCurrencies() As String
            Get
                Return ResourceManager.GetString("AvailCurrencies", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Average() As String
            Get
                Return ResourceManager.GetString("Average", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Averages() As String
            Get
                Return ResourceManager.GetString("Averages", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AvgModeIncluded() As String
            Get
                Return ResourceManager.GetString("AvgModeIncluded", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AvgModeNotIncluded() As String
            Get
                Return ResourceManager.GetString("AvgModeNotIncluded", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AvgModePartiallyIncluded() As String
            Get
                Return ResourceManager.GetString("AvgModePartiallyIncluded", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AvgWageData() As String
            Get
                Return ResourceManager.GetString("AvgWageData", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AvgWeigtItemsRevaluatedSeparately() As String
            Get
                Return ResourceManager.GetString("AvgWeigtItemsRevaluatedSeparately", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Balance() As String
            Get
                Return ResourceManager.GetString("Balance", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property BalSumAfterOp() As String
            Get
                Return ResourceManager.GetString("BalSumAfterOp", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property BalSumBeforeOp() As String
            Get
                Return ResourceManager.GetString("BalSumBeforeOp", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property BalSumOff() As String
            Get
                Return ResourceManager.GetString("BalSumOff", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Bank_TBC() As String
            Get
                Return ResourceManager.GetString("Bank_TBC", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property BankAcquiringAccount() As String
            Get
                Return ResourceManager.GetString("BankAcquiringAccount", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property BankNotExist() As String
            Get
                Return ResourceManager.GetString("BankNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property BarCodeNotExist() As String
            Get
                Return ResourceManager.GetString("BarCodeNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property BarCodeOrCodeNotExist() As String
            Get
                Return ResourceManager.GetString("BarCodeOrCodeNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property BarCodeOrCodeNotExistMTOrService() As String
            Get
                Return ResourceManager.GetString("BarCodeOrCodeNotExistMTOrService", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property BaseDocTimeValidate() As String
            Get
                Return ResourceManager.GetString("BaseDocTimeValidate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property BaseIncome() As String
            Get
                Return ResourceManager.GetString("BaseIncome", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property BaseISNAlreadyExists() As String
            Get
                Return ResourceManager.GetString("BaseISNAlreadyExists", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property BaseISNEmpty() As String
            Get
                Return ResourceManager.GetString("BaseISNEmpty", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property BaudRates() As String
            Get
                Return ResourceManager.GetString("BaudRates", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property BeforeReconstruction() As String
            Get
                Return ResourceManager.GetString("BeforeReconstruction", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property BenCalc942ExistCurrMonth() As String
            Get
                Return ResourceManager.GetString("BenCalc942ExistCurrMonth", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property BenCalc943ExistCurrMonth() As String
            Get
                Return ResourceManager.GetString("BenCalc943ExistCurrMonth", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property BenCalc947ExistCurrMonth() As String
            Get
                Return ResourceManager.GetString("BenCalc947ExistCurrMonth", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property BenCalc948ExistCurrMonth() As String
            Get
                Return ResourceManager.GetString("BenCalc948ExistCurrMonth", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property BenefitData() As String
            Get
                Return ResourceManager.GetString("BenefitData", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property BenefitListValidate() As String
            Get
                Return ResourceManager.GetString("BenefitListValidate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property BenefitNotExist() As String
            Get
                Return ResourceManager.GetString("BenefitNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property BenefitSumm() As String
            Get
                Return ResourceManager.GetString("BenefitSumm", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property BenSumMustBePositive() As String
            Get
                Return ResourceManager.GetString("BenSumMustBePositive", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property BestSellers() As String
            Get
                Return ResourceManager.GetString("BestSellers", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property BigDifference() As String
            Get
                Return ResourceManager.GetString("BigDifference", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property BiometricPassport() As String
            Get
                Return ResourceManager.GetString("BiometricPassport", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property BirthCertificate() As String
            Get
                Return ResourceManager.GetString("BirthCertificate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property BKDatabaseConverter() As String
            Get
                Return ResourceManager.GetString("BKDatabaseConverter", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property BKDBVersionInconsistencyForConverted() As String
            Get
                Return ResourceManager.GetString("BKDBVersionInconsistencyForConverted", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property BothCurrAreNotNCC() As String
            Get
                Return ResourceManager.GetString("BothCurrAreNotNCC", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property BriefAccExpense() As String
            Get
                Return ResourceManager.GetString("BriefAccExpense", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Brother() As String
            Get
                Return ResourceManager.GetString("Brother", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property BTExistsTransaction() As String
            Get
                Return ResourceManager.GetString("BTExistsTransaction", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Building() As String
            Get
                Return ResourceManager.GetString("Building", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property BuyerAcc() As String
            Get
                Return ResourceManager.GetString("BuyerAcc", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
