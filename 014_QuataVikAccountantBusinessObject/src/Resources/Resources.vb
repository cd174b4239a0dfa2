Option Strict On
Option Explicit On

Namespace Resources
Partial Public Module Resources

    ''' <summary>
    ''' Each property looks the text up on every read and keeps no copy, so a change of culture
    ''' shows on the next access. The lookup falls back from the requested culture through its
    ''' parent cultures to the neutral resources. If the key is in none of them, GetString returns
    ''' Nothing rather than throwing, so callers that format or concatenate the result get Nothing
    ''' instead of an error.
    ''' </summary>
    Public ReadOnly Property TAccountByAnalytic1 As String
        Get
            ' The property name and the quoted key are separate: renaming the property leaves the
            ' lookup unchanged, but editing the literal breaks its link to the resource entry.
            ' GetString throws InvalidOperationException when the entry exists but holds a
            ' non-string value, so every name used here must be stored as a string resource.
            Return ResourceManager.GetString("TAccountByAnalytic1", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' There are five TAccountBy keys: Analytic1, Analytic2, Material, Partner and SyntheticAcc.
    ''' Each is a separate lookup, so translating one leaves the other four on whatever text the
    ''' fallback finds.
    ''' </summary>
    Public ReadOnly Property TAccountByAnalytic2 As String
        Get
            Return ResourceManager.GetString("TAccountByAnalytic2", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' TAccountByMaterial shares only a prefix with its neighbours, and no text is composed from
    ''' the prefix.
    ''' </summary>
    Public ReadOnly Property TAccountByMaterial As String
        Get
            Return ResourceManager.GetString("TAccountByMaterial", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property TAccountByPartner As String
        Get
            Return ResourceManager.GetString("TAccountByPartner", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' TAccountBySyntheticAcc ends in Acc, while other keys spell the word out as Account. Both
    ''' styles occur, and each literal must match its own entry.
    ''' </summary>
    Public ReadOnly Property TAccountBySyntheticAcc As String
        Get
            Return ResourceManager.GetString("TAccountBySyntheticAcc", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' TaxAreaCode starts the Tax group. The keys are sorted case-insensitively, so TaxAreaCode
    ''' follows TAccountBySyntheticAcc ("tac" before "tax"). The order has no effect on lookup.
    ''' </summary>
    Public ReadOnly Property TaxAreaCode As String
        Get
            Return ResourceManager.GetString("TaxAreaCode", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' The key is matched exactly as written, so it must stay identical to the entry name in the
    ''' resource file. Changing its spelling here without changing the resource makes the lookup
    ''' return Nothing, and so does changing the resource alone.
    ''' </summary>
    Public ReadOnly Property TaxCodeMismatc As String
        Get
            Return ResourceManager.GetString("TaxCodeMismatc", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' TaxInvNumExists and TaxInvoiceNumber use the short and the full form of the same words. They
    ''' are different keys, and a search for one spelling misses the other.
    ''' </summary>
    Public ReadOnly Property TaxInvNumExists As String
        Get
            Return ResourceManager.GetString("TaxInvNumExists", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' TaxInvoiceAnnuled is found only under that exact spelling. The resx entry must carry the
    ''' same name.
    ''' </summary>
    Public ReadOnly Property TaxInvoiceAnnuled As String
        Get
            Return ResourceManager.GetString("TaxInvoiceAnnuled", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property TaxInvoiceNumber As String
        Get
            Return ResourceManager.GetString("TaxInvoiceNumber", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' TaxInvTypeAccDoc and TaxSpecialInvoice are independent entries in the Tax group.
    ''' </summary>
    Public ReadOnly Property TaxInvTypeAccDoc As String
        Get
            Return ResourceManager.GetString("TaxInvTypeAccDoc", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property TaxSpecialInvoice As String
        Get
            Return ResourceManager.GetString("TaxSpecialInvoice", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' Worked example of the case-insensitive order: TBCErrorTransferToOtherBankInForeignCurr
    ''' follows TaxSpecialInvoice because "ta" sorts before "tb". In an ordinal sort the uppercase B
    ''' would have placed it before every Ta key.
    ''' </summary>
    Public ReadOnly Property TBCErrorTransferToOtherBankInForeignCurr As String
        Get
            Return ResourceManager.GetString("TBCErrorTransferToOtherBankInForeignCurr", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' TemplatesDescription is a separate entry from the other Templates keys. No Templates text is
    ''' derived from it.
    ''' </summary>
    Public ReadOnly Property TemplatesDescription As String
        Get
            Return ResourceManager.GetString("TemplatesDescription", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' As with the other keys, the spelling in this literal is what the lookup uses. Correcting it
    ''' in only one place, here or in the resource file, loses the text.
    ''' </summary>
    Public ReadOnly Property TemplatesFolderLable As String
        Get
            Return ResourceManager.GetString("TemplatesFolderLable", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' TemplatesGujqahark1, 2 and 3, Building and Trans are five independent keys sharing one
    ''' prefix. The digits and suffixes are part of each key name.
    ''' </summary>
    Public ReadOnly Property TemplatesGujqahark1 As String
        Get
            Return ResourceManager.GetString("TemplatesGujqahark1", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property TemplatesGujqahark2 As String
        Get
            Return ResourceManager.GetString("TemplatesGujqahark2", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property TemplatesGujqahark3 As String
        Get
            Return ResourceManager.GetString("TemplatesGujqahark3", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property TemplatesGujqaharkBuilding As String
        Get
            Return ResourceManager.GetString("TemplatesGujqaharkBuilding", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property TemplatesGujqaharkTrans As String
        Get
            Return ResourceManager.GetString("TemplatesGujqaharkTrans", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' TemplatesInvList, TemplatesSocRep and TemplatesSocRepQuarter are separate entries. The
    ''' Quarter variant is its own key, not a formatted form of TemplatesSocRep.
    ''' </summary>
    Public ReadOnly Property TemplatesInvList As String
        Get
            Return ResourceManager.GetString("TemplatesInvList", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property TemplatesSocRep As String
        Get
            Return ResourceManager.GetString("TemplatesSocRep", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property TemplatesSocRepQuarter As String
        Get
            Return ResourceManager.GetString("TemplatesSocRepQuarter", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' TheCode is a key of its own, separate from any Code key in other resource classes.
    ''' </summary>
    Public ReadOnly Property TheCode As String
        Get
            Return ResourceManager.GetString("TheCode", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' ThirdMonthDay, ThirdMonthSumm and ThirdMonthVacSummMustBeZero form a trio of independent
    ''' lookups.
    ''' </summary>
    Public ReadOnly Property ThirdMonthDay As String
        Get
            Return ResourceManager.GetString("ThirdMonthDay", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ThirdMonthSumm As String
        Get
            Return ResourceManager.GetString("ThirdMonthSumm", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ThirdMonthVacSummMustBeZero As String
        Get
            Return ResourceManager.GetString("ThirdMonthVacSummMustBeZero", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' TotalCostCur, TotalFor12Months and TotalSummVariance are three entries. The 12 is part of a
    ''' key name, not a value the getter computes.
    ''' </summary>
    Public ReadOnly Property TotalCostCur As String
        Get
            Return ResourceManager.GetString("TotalCostCur", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property TotalFor12Months As String
        Get
            Return ResourceManager.GetString("TotalFor12Months", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' TotalSummVariance and VATSummVariance spell Summ with a double m, while VarianceSum further
    ''' down uses a single one. Each literal must match its own entry.
    ''' </summary>
    Public ReadOnly Property TotalSummVariance As String
        Get
            Return ResourceManager.GetString("TotalSummVariance", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' Transactions and TransactionsJournal are two keys, and TransDate uses the shorter Trans
    ''' form. They are independent of one another.
    ''' </summary>
    Public ReadOnly Property Transactions As String
        Get
            Return ResourceManager.GetString("Transactions", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property TransactionsJournal As String
        Get
            Return ResourceManager.GetString("TransactionsJournal", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property TransDate As String
        Get
            Return ResourceManager.GetString("TransDate", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' The three Transferring keys (RevaluationsToDocs, SalaryEntriesToMemOrdDoc, WGAvgWages) are
    ''' separate entries.
    ''' </summary>
    Public ReadOnly Property TransferringRevaluationsToDocs As String
        Get
            Return ResourceManager.GetString("TransferringRevaluationsToDocs", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property TransferringSalaryEntriesToMemOrdDoc As String
        Get
            Return ResourceManager.GetString("TransferringSalaryEntriesToMemOrdDoc", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property TransferringWGAvgWages As String
        Get
            Return ResourceManager.GetString("TransferringWGAvgWages", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' TransitAccount, TransitPartnerEmpty, VarianceTransitAccount and VacEntriesTransitAccComment
    ''' all mention Transit, but each is a separate entry.
    ''' </summary>
    Public ReadOnly Property TransitAccount As String
        Get
            Return ResourceManager.GetString("TransitAccount", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' TransitAnanytic1Empty and TransitAnanytic2Empty share the same spelling in both the property
    ''' and the key. Any rename must cover both the properties and the resource entries together.
    ''' </summary>
    Public ReadOnly Property TransitAnanytic1Empty As String
        Get
            Return ResourceManager.GetString("TransitAnanytic1Empty", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property TransitAnanytic2Empty As String
        Get
            Return ResourceManager.GetString("TransitAnanytic2Empty", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' TransitPartnerEmpty spells its middle word normally, unlike the two TransitAnanytic keys
    ''' just above. All three names must stay as written to match their entries.
    ''' </summary>
    Public ReadOnly Property TransitPartnerEmpty As String
        Get
            Return ResourceManager.GetString("TransitPartnerEmpty", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' TravelDocument is a single plain lookup with no other key in its group.
    ''' </summary>
    Public ReadOnly Property TravelDocument As String
        Get
            Return ResourceManager.GetString("TravelDocument", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' The end-remainder group has four accessors: CR and DB, each in an Amd and a Cur form.
    ''' </summary>
    Public ReadOnly Property TurnEndRemCRAmd As String
        Get
            Return ResourceManager.GetString("TurnEndRemCRAmd", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property TurnEndRemCRCur As String
        Get
            Return ResourceManager.GetString("TurnEndRemCRCur", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property TurnEndRemDBAmd As String
        Get
            Return ResourceManager.GetString("TurnEndRemDBAmd", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property TurnEndRemDBCur As String
        Get
            Return ResourceManager.GetString("TurnEndRemDBCur", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' TurnOverAcc stands apart from the four TurnOver amount keys that follow.
    ''' </summary>
    Public ReadOnly Property TurnOverAcc As String
        Get
            Return ResourceManager.GetString("TurnOverAcc", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' TurnOverByDate and TurnOverforDate differ both in the word and in its case, with capital B
    ''' in one and lowercase f in the other. They are two separate entries, and swapping the
    ''' literals changes which text is shown.
    ''' </summary>
    Public ReadOnly Property TurnOverByDate As String
        Get
            Return ResourceManager.GetString("TurnOverByDate", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' The TurnOver amount set has four keys: CR and DB, each in an Amd and a Cur form. Unlike the
    ''' StartRem set below, both forms exist for both sides.
    ''' </summary>
    Public ReadOnly Property TurnOverCRAmd As String
        Get
            Return ResourceManager.GetString("TurnOverCRAmd", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property TurnOverCRCur As String
        Get
            Return ResourceManager.GetString("TurnOverCRCur", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property TurnOverDBAmd As String
        Get
            Return ResourceManager.GetString("TurnOverDBAmd", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property TurnOverDBCur As String
        Get
            Return ResourceManager.GetString("TurnOverDBCur", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property TurnOverforDate As String
        Get
            Return ResourceManager.GetString("TurnOverforDate", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' TurnOverWrong is independent of the TurnOver amount keys. Reading it does not involve any of
    ''' them.
    ''' </summary>
    Public ReadOnly Property TurnOverWrong As String
        Get
            Return ResourceManager.GetString("TurnOverWrong", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' The start-remainder group has only the Cur forms, for CR and DB. No StartRem Amd key has an
    ''' accessor here.
    ''' </summary>
    Public ReadOnly Property TurnStartRemCRCur As String
        Get
            Return ResourceManager.GetString("TurnStartRemCRCur", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property TurnStartRemDBCur As String
        Get
            Return ResourceManager.GetString("TurnStartRemDBCur", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' TypeDoesNotExist returns only its stored text. Any type name a message shows is supplied by
    ''' the caller.
    ''' </summary>
    Public ReadOnly Property TypeDoesNotExist As String
        Get
            Return ResourceManager.GetString("TypeDoesNotExist", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' UnitInvoiceGECreateFromSalesJournals is matched as one whole name, including the GE inside
    ''' it.
    ''' </summary>
    Public ReadOnly Property UnitInvoiceGECreateFromSalesJournals As String
        Get
            Return ResourceManager.GetString("UnitInvoiceGECreateFromSalesJournals", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' UnknownXMLStatement keeps XML in capitals. The entry name must match that casing.
    ''' </summary>
    Public ReadOnly Property UnknownXMLStatement As String
        Get
            Return ResourceManager.GetString("UnknownXMLStatement", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' UseHRSystem and UseHRSystemRequiresRestart are separate keys. Reading one does not read the
    ''' other.
    ''' </summary>
    Public ReadOnly Property UseHRSystem As String
        Get
            Return ResourceManager.GetString("UseHRSystem", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property UseHRSystemRequiresRestart As String
        Get
            Return ResourceManager.GetString("UseHRSystemRequiresRestart", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' VacAndBenDataValidate opens the Vac keys. Vac and Vacation prefixes are both used, so a
    ''' search must try both.
    ''' </summary>
    Public ReadOnly Property VacAndBenDataValidate As String
        Get
            Return ResourceManager.GetString("VacAndBenDataValidate", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' The digits are part of the key string. Accessors exist only for 942, 943, 947 and 948, both
    ''' in this Vacation set and in the VacComp set below. A lookup for any other number needs both
    ''' a new property and a new resource entry.
    ''' </summary>
    Public ReadOnly Property Vacation942ExistCurrMonth As String
        Get
            Return ResourceManager.GetString("Vacation942ExistCurrMonth", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property Vacation943ExistCurrMonth As String
        Get
            Return ResourceManager.GetString("Vacation943ExistCurrMonth", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property Vacation947ExistCurrMonth As String
        Get
            Return ResourceManager.GetString("Vacation947ExistCurrMonth", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property Vacation948ExistCurrMonth As String
        Get
            Return ResourceManager.GetString("Vacation948ExistCurrMonth", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' VacationData and VacationSumm belong with VacDays further down, which uses the short Vac
    ''' prefix. The three are independent entries.
    ''' </summary>
    Public ReadOnly Property VacationData As String
        Get
            Return ResourceManager.GetString("VacationData", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property VacationSumm As String
        Get
            Return ResourceManager.GetString("VacationSumm", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' The key keeps the spelling VacComensationSumm. The resource entry must carry exactly that
    ''' name or this property returns Nothing.
    ''' </summary>
    Public ReadOnly Property VacComensationSumm As String
        Get
            Return ResourceManager.GetString("VacComensationSumm", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property VacComp942ExistCurrMonth As String
        Get
            Return ResourceManager.GetString("VacComp942ExistCurrMonth", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property VacComp943ExistCurrMonth As String
        Get
            Return ResourceManager.GetString("VacComp943ExistCurrMonth", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property VacComp947ExistCurrMonth As String
        Get
            Return ResourceManager.GetString("VacComp947ExistCurrMonth", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property VacComp948ExistCurrMonth As String
        Get
            Return ResourceManager.GetString("VacComp948ExistCurrMonth", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' VacDays sorts after the VacComp keys because of case-insensitive order ("vacd" after
    ''' "vacc").
    ''' </summary>
    Public ReadOnly Property VacDays As String
        Get
            Return ResourceManager.GetString("VacDays", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' VacEntriesTransitAccComment is its own entry. It does not reuse TransitAccount's text.
    ''' </summary>
    Public ReadOnly Property VacEntriesTransitAccComment As String
        Get
            Return ResourceManager.GetString("VacEntriesTransitAccComment", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' VacSummMustBePositive and VacSummMustBePositiveForPension are two keys. The longer one is
    ''' not a suffix the getter appends.
    ''' </summary>
    Public ReadOnly Property VacSummMustBePositive As String
        Get
            Return ResourceManager.GetString("VacSummMustBePositive", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property VacSummMustBePositiveForPension As String
        Get
            Return ResourceManager.GetString("VacSummMustBePositiveForPension", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' ValidAccParentOffBal and ValidAccParentType use the Valid prefix, while the keys from
    ''' ValidateAccEditWithAnalytics on use Validate. Both prefixes are ordinary parts of the key
    ''' names.
    ''' </summary>
    Public ReadOnly Property ValidAccParentOffBal As String
        Get
            Return ResourceManager.GetString("ValidAccParentOffBal", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidAccParentType As String
        Get
            Return ResourceManager.GetString("ValidAccParentType", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' The RemClosing keys are ValidAnalyticAccRemClosing, ValidIdentAccRemClosing,
    ''' ValidIdentPartAccRemClosing and ValidPartOrAnalyticsAccRemClosing. They are four separate
    ''' entries scattered by sort order.
    ''' </summary>
    Public ReadOnly Property ValidAnalyticAccRemClosing As String
        Get
            Return ResourceManager.GetString("ValidAnalyticAccRemClosing", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' The ValidateAcc keys run from EditWithAnalytics to HaveZRemains. ValidateAccHaveRemains and
    ''' ValidateAccHaveZRemains differ by one letter and are distinct entries.
    ''' </summary>
    Public ReadOnly Property ValidateAccEditWithAnalytics As String
        Get
            Return ResourceManager.GetString("ValidateAccEditWithAnalytics", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidateAccEditWithPart As String
        Get
            Return ResourceManager.GetString("ValidateAccEditWithPart", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidateAccHaveDraftEntry As String
        Get
            Return ResourceManager.GetString("ValidateAccHaveDraftEntry", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidateAccHaveEntry As String
        Get
            Return ResourceManager.GetString("ValidateAccHaveEntry", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidateAccHaveLeafs As String
        Get
            Return ResourceManager.GetString("ValidateAccHaveLeafs", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidateAccHaveRemains As String
        Get
            Return ResourceManager.GetString("ValidateAccHaveRemains", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' ValidateAccHaveRemDel pairs by name with ValidateAnalyticRemDel and ValidatePartRemDel. All
    ''' three are separate lookups.
    ''' </summary>
    Public ReadOnly Property ValidateAccHaveRemDel As String
        Get
            Return ResourceManager.GetString("ValidateAccHaveRemDel", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidateAccHaveZRemains As String
        Get
            Return ResourceManager.GetString("ValidateAccHaveZRemains", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidateAnalyticRemDel As String
        Get
            Return ResourceManager.GetString("ValidateAnalyticRemDel", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' ValidateChangePrices and ValidateCodeContainsSymb are unrelated entries next to each other
    ''' in sort order.
    ''' </summary>
    Public ReadOnly Property ValidateChangePrices As String
        Get
            Return ResourceManager.GetString("ValidateChangePrices", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidateCodeContainsSymb As String
        Get
            Return ResourceManager.GetString("ValidateCodeContainsSymb", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' ValidateConvertMTHIRowID and ValidateConvertQWHIRowID differ only in their MT and QW parts.
    ''' Each must match its own entry exactly.
    ''' </summary>
    Public ReadOnly Property ValidateConvertMTHIRowID As String
        Get
            Return ResourceManager.GetString("ValidateConvertMTHIRowID", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidateConvertQWHIRowID As String
        Get
            Return ResourceManager.GetString("ValidateConvertQWHIRowID", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidateCurMonthSummPositive As String
        Get
            Return ResourceManager.GetString("ValidateCurMonthSummPositive", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' ValidateCurrnotAvail has a lowercase n in the middle. The resx entry name must keep that
    ''' casing.
    ''' </summary>
    Public ReadOnly Property ValidateCurrnotAvail As String
        Get
            Return ResourceManager.GetString("ValidateCurrnotAvail", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidateDays As String
        Get
            Return ResourceManager.GetString("ValidateDays", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' ValidateDbOrCrRems is a single key. It is not composed from the Cr and Db row keys further
    ''' down.
    ''' </summary>
    Public ReadOnly Property ValidateDbOrCrRems As String
        Get
            Return ResourceManager.GetString("ValidateDbOrCrRems", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidateDeleteSalaryDoc As String
        Get
            Return ResourceManager.GetString("ValidateDeleteSalaryDoc", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' ValidateDepthLevIsLimit returns text only. Any depth value a message shows is supplied by
    ''' the caller.
    ''' </summary>
    Public ReadOnly Property ValidateDepthLevIsLimit As String
        Get
            Return ResourceManager.GetString("ValidateDepthLevIsLimit", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' ValidateDocNAlreadyExist is spelled with DocN and is a different key from
    ''' ValidateEmptyDocNum.
    ''' </summary>
    Public ReadOnly Property ValidateDocNAlreadyExist As String
        Get
            Return ResourceManager.GetString("ValidateDocNAlreadyExist", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' ValidateECROperatorOrECROperatorPin repeats ECROperator inside its name, and the literal
    ''' must keep both occurrences to match.
    ''' </summary>
    Public ReadOnly Property ValidateECROperatorOrECROperatorPin As String
        Get
            Return ResourceManager.GetString("ValidateECROperatorOrECROperatorPin", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidateEditable As String
        Get
            Return ResourceManager.GetString("ValidateEditable", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' There are nine ValidateEmpty keys: AbsenceType, DatePeriod, DocNum, Employee, FeeHold,
    ''' MtList, Name, Number and TypeName. ValidEmptyIncomeStorage further down uses the Valid
    ''' prefix and belongs to none of them.
    ''' </summary>
    Public ReadOnly Property ValidateEmptyAbsenceType As String
        Get
            Return ResourceManager.GetString("ValidateEmptyAbsenceType", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidateEmptyDatePeriod As String
        Get
            Return ResourceManager.GetString("ValidateEmptyDatePeriod", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidateEmptyDocNum As String
        Get
            Return ResourceManager.GetString("ValidateEmptyDocNum", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidateEmptyEmployee As String
        Get
            Return ResourceManager.GetString("ValidateEmptyEmployee", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidateEmptyFeeHold As String
        Get
            Return ResourceManager.GetString("ValidateEmptyFeeHold", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidateEmptyMtList As String
        Get
            Return ResourceManager.GetString("ValidateEmptyMtList", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidateEmptyName As String
        Get
            Return ResourceManager.GetString("ValidateEmptyName", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidateEmptyNumber As String
        Get
            Return ResourceManager.GetString("ValidateEmptyNumber", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidateEmptyTypeName As String
        Get
            Return ResourceManager.GetString("ValidateEmptyTypeName", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' The five ValidateEntriesRow keys (ErrorCr, ErrorDb, InvalidAnalytic1, InvalidAnalytic2,
    ''' InvalidPartner) mirror the TAccountBy Analytic1, Analytic2 and Partner names but are
    ''' separate entries.
    ''' </summary>
    Public ReadOnly Property ValidateEntriesRowErrorCr As String
        Get
            Return ResourceManager.GetString("ValidateEntriesRowErrorCr", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidateEntriesRowErrorDb As String
        Get
            Return ResourceManager.GetString("ValidateEntriesRowErrorDb", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidateEntriesRowInvalidAnalytic1 As String
        Get
            Return ResourceManager.GetString("ValidateEntriesRowInvalidAnalytic1", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidateEntriesRowInvalidAnalytic2 As String
        Get
            Return ResourceManager.GetString("ValidateEntriesRowInvalidAnalytic2", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidateEntriesRowInvalidPartner As String
        Get
            Return ResourceManager.GetString("ValidateEntriesRowInvalidPartner", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' ValidateEntrListIsEmpty uses Entr, not Entries, so a search for ValidateEntries does not
    ''' find it.
    ''' </summary>
    Public ReadOnly Property ValidateEntrListIsEmpty As String
        Get
            Return ResourceManager.GetString("ValidateEntrListIsEmpty", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' ValidateIncomeTax and ValidIncomeTaxAndReducedIncome are independent entries under different
    ''' prefixes.
    ''' </summary>
    Public ReadOnly Property ValidateIncomeTax As String
        Get
            Return ResourceManager.GetString("ValidateIncomeTax", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' The init-date keys are ValidateInitDate, ValidateWGInitDate, ValidateInitialDataDocList and
    ''' ValidateWGInitialDataInputDocDate. Init and Initial are both used and must stay as written.
    ''' </summary>
    Public ReadOnly Property ValidateInitDate As String
        Get
            Return ResourceManager.GetString("ValidateInitDate", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidateInitialDataDocList As String
        Get
            Return ResourceManager.GetString("ValidateInitialDataDocList", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidateInvalidRecAccKey As String
        Get
            Return ResourceManager.GetString("ValidateInvalidRecAccKey", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' ValidateMtINcome and ValidateMtINcomeAcc have a capital N, while ValidMtIncomeAccAndPrice
    ''' and its neighbours use Income. A case-sensitive search for one form misses the other.
    ''' </summary>
    Public ReadOnly Property ValidateMtINcome As String
        Get
            Return ResourceManager.GetString("ValidateMtINcome", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidateMtINcomeAcc As String
        Get
            Return ResourceManager.GetString("ValidateMtINcomeAcc", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' ValidateMTMoveDraftDelete uses uppercase MT, like ValidMTMoveStoragesvalues, while other
    ''' keys use Mt. Each casing is part of its own key.
    ''' </summary>
    Public ReadOnly Property ValidateMTMoveDraftDelete As String
        Get
            Return ResourceManager.GetString("ValidateMTMoveDraftDelete", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' ValidateMTOverhedExpDocStore and ValidateRemForOverheadExp spell the middle word
    ''' differently. Each literal matches its own entry as spelled.
    ''' </summary>
    Public ReadOnly Property ValidateMTOverhedExpDocStore As String
        Get
            Return ResourceManager.GetString("ValidateMTOverhedExpDocStore", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidateNotAnalyticRemEdit As String
        Get
            Return ResourceManager.GetString("ValidateNotAnalyticRemEdit", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidateNotPartRemEdit As String
        Get
            Return ResourceManager.GetString("ValidateNotPartRemEdit", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' ValidatePageNumber and ValidateRowNumber are separate keys. Any number a message shows is
    ''' supplied by the caller.
    ''' </summary>
    Public ReadOnly Property ValidatePageNumber As String
        Get
            Return ResourceManager.GetString("ValidatePageNumber", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidateParentAcc As String
        Get
            Return ResourceManager.GetString("ValidateParentAcc", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidatePartHaveZRemains As String
        Get
            Return ResourceManager.GetString("ValidatePartHaveZRemains", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidatePartRemDel As String
        Get
            Return ResourceManager.GetString("ValidatePartRemDel", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' ValidatePercent and ValidateQuantIsPositive only return stored text. The range checks they
    ''' describe are made elsewhere.
    ''' </summary>
    Public ReadOnly Property ValidatePercent As String
        Get
            Return ResourceManager.GetString("ValidatePercent", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidateQuantIsPositive As String
        Get
            Return ResourceManager.GetString("ValidateQuantIsPositive", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' ValidateQWIncomeRemDuplicateRow is the only QW key in its position. It is a plain lookup
    ''' like the rest.
    ''' </summary>
    Public ReadOnly Property ValidateQWIncomeRemDuplicateRow As String
        Get
            Return ResourceManager.GetString("ValidateQWIncomeRemDuplicateRow", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' ValidateQWRowQTYAndPartiesQty and ValidateRowQTYAndPartiesQty differ only by the QW part.
    ''' They are distinct entries and can hold different text.
    ''' </summary>
    Public ReadOnly Property ValidateQWRowQTYAndPartiesQty As String
        Get
            Return ResourceManager.GetString("ValidateQWRowQTYAndPartiesQty", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidateRemForOverheadExp As String
        Get
            Return ResourceManager.GetString("ValidateRemForOverheadExp", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' ValidateRowDelete is independent of ValidateDeleteSalaryDoc, which has its words in the
    ''' other order.
    ''' </summary>
    Public ReadOnly Property ValidateRowDelete As String
        Get
            Return ResourceManager.GetString("ValidateRowDelete", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidateRowNumber As String
        Get
            Return ResourceManager.GetString("ValidateRowNumber", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidateRowQTYAndPartiesQty As String
        Get
            Return ResourceManager.GetString("ValidateRowQTYAndPartiesQty", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' ValidateSex and ValidateSumma are plain entries that only return stored text.
    ''' </summary>
    Public ReadOnly Property ValidateSex As String
        Get
            Return ResourceManager.GetString("ValidateSex", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidateSumma As String
        Get
            Return ResourceManager.GetString("ValidateSumma", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidateWGInitDate As String
        Get
            Return ResourceManager.GetString("ValidateWGInitDate", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidateWGInitialDataInputDocDate As String
        Get
            Return ResourceManager.GetString("ValidateWGInitialDataInputDocDate", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' ValidateWrongPeriodYear closes the Validate block. Whatever year a message shows is supplied
    ''' by the caller.
    ''' </summary>
    Public ReadOnly Property ValidateWrongPeriodYear As String
        Get
            Return ResourceManager.GetString("ValidateWrongPeriodYear", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' Worked example of the ordering: ValidAverageWage follows ValidateWrongPeriodYear because
    ''' case-insensitively "validat" sorts before "validav". That puts the Valid block after the
    ''' Validate block here.
    ''' </summary>
    Public ReadOnly Property ValidAverageWage As String
        Get
            Return ResourceManager.GetString("ValidAverageWage", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' ValidBarCodeUniqueMaterial and ValidBarCodeUniqueService are two entries with a shared
    ''' prefix.
    ''' </summary>
    Public ReadOnly Property ValidBarCodeUniqueMaterial As String
        Get
            Return ResourceManager.GetString("ValidBarCodeUniqueMaterial", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidBarCodeUniqueService As String
        Get
            Return ResourceManager.GetString("ValidBarCodeUniqueService", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' ValidBusAddrListDuplicated and ValidFAInvNumCodeDuplicated share the word Duplicated but are
    ''' unrelated entries.
    ''' </summary>
    Public ReadOnly Property ValidBusAddrListDuplicated As String
        Get
            Return ResourceManager.GetString("ValidBusAddrListDuplicated", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' ValidCashesAccount and ValidSettlAccAccount spell account differently at different points in
    ''' their names. Each matches only its own entry.
    ''' </summary>
    Public ReadOnly Property ValidCashesAccount As String
        Get
            Return ResourceManager.GetString("ValidCashesAccount", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidDbCrCurrs As String
        Get
            Return ResourceManager.GetString("ValidDbCrCurrs", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidDefaultAccInBankDelete As String
        Get
            Return ResourceManager.GetString("ValidDefaultAccInBankDelete", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' ValidEmplList and ValidEmplListWEntries are two keys. The WEntries form is not built from
    ''' the shorter one.
    ''' </summary>
    Public ReadOnly Property ValidEmplList As String
        Get
            Return ResourceManager.GetString("ValidEmplList", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidEmplListWEntries As String
        Get
            Return ResourceManager.GetString("ValidEmplListWEntries", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidEmployerAndSocSumm As String
        Get
            Return ResourceManager.GetString("ValidEmployerAndSocSumm", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidEmptyIncomeStorage As String
        Get
            Return ResourceManager.GetString("ValidEmptyIncomeStorage", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' The ValidFA keys are FirstYearInitValues, InitValues, InvNumCodeDuplicated and
    ''' NewDepCalcDate. They are four separate entries.
    ''' </summary>
    Public ReadOnly Property ValidFAFirstYearInitValues As String
        Get
            Return ResourceManager.GetString("ValidFAFirstYearInitValues", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidFAInitValues As String
        Get
            Return ResourceManager.GetString("ValidFAInitValues", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidFAInvNumCodeDuplicated As String
        Get
            Return ResourceManager.GetString("ValidFAInvNumCodeDuplicated", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidFANewDepCalcDate As String
        Get
            Return ResourceManager.GetString("ValidFANewDepCalcDate", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' Lookups are case-sensitive because the ResourceManager default for IgnoreCase is False.
    ''' ValidFeesCheckboxes here and ValidFeesCheckBoxes1 and ValidFeesCheckBoxes2 below are
    ''' therefore separate entries. A key typed with other casing does not find this one.
    ''' </summary>
    Public ReadOnly Property ValidFeesCheckboxes As String
        Get
            Return ResourceManager.GetString("ValidFeesCheckboxes", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' The capital B in this key and the lowercase b in ValidFeesCheckboxes above must each match
    ''' their own resource entry.
    ''' </summary>
    Public ReadOnly Property ValidFeesCheckBoxes1 As String
        Get
            Return ResourceManager.GetString("ValidFeesCheckBoxes1", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' ValidFeesCheckBoxes2 shares its capital B with ValidFeesCheckBoxes1 and is looked up on its
    ''' own.
    ''' </summary>
    Public ReadOnly Property ValidFeesCheckBoxes2 As String
        Get
            Return ResourceManager.GetString("ValidFeesCheckBoxes2", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' ValidFHDateAndDateON ends in uppercase ON, which must match the resx entry exactly.
    ''' </summary>
    Public ReadOnly Property ValidFHDateAndDateON As String
        Get
            Return ResourceManager.GetString("ValidFHDateAndDateON", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidIdentAccRemClosing As String
        Get
            Return ResourceManager.GetString("ValidIdentAccRemClosing", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidIdentPartAccRemClosing As String
        Get
            Return ResourceManager.GetString("ValidIdentPartAccRemClosing", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' ValidIdentPartAccRevaluation and ValidPartOrAnalyticsAccRevaluation form the Revaluation
    ''' pair. They parallel the RemClosing keys but are separate entries.
    ''' </summary>
    Public ReadOnly Property ValidIdentPartAccRevaluation As String
        Get
            Return ResourceManager.GetString("ValidIdentPartAccRevaluation", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidIncomeTaxAndReducedIncome As String
        Get
            Return ResourceManager.GetString("ValidIncomeTaxAndReducedIncome", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' ValidMasterRestore is a single plain lookup.
    ''' </summary>
    Public ReadOnly Property ValidMasterRestore As String
        Get
            Return ResourceManager.GetString("ValidMasterRestore", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' ValidMtIncomeAccAndPrice, ValidMtIncomeAccAndPricePart and ValidMtIncomeRemStorageAccPrice
    ''' are three keys. The Part form is its own entry.
    ''' </summary>
    Public ReadOnly Property ValidMtIncomeAccAndPrice As String
        Get
            Return ResourceManager.GetString("ValidMtIncomeAccAndPrice", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidMtIncomeAccAndPricePart As String
        Get
            Return ResourceManager.GetString("ValidMtIncomeAccAndPricePart", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidMtIncomeRemStorageAccPrice As String
        Get
            Return ResourceManager.GetString("ValidMtIncomeRemStorageAccPrice", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' ValidMTMoveStoragesvalues ends in lowercase values, while ValidQWMoveDepsValues uses a
    ''' capital V. Each casing is part of its own key.
    ''' </summary>
    Public ReadOnly Property ValidMTMoveStoragesvalues As String
        Get
            Return ResourceManager.GetString("ValidMTMoveStoragesvalues", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' ValidParentSubsetAccType and ValidAccParentType are distinct entries despite the overlapping
    ''' words.
    ''' </summary>
    Public ReadOnly Property ValidParentSubsetAccType As String
        Get
            Return ResourceManager.GetString("ValidParentSubsetAccType", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidPartOrAnalyticsAccRemClosing As String
        Get
            Return ResourceManager.GetString("ValidPartOrAnalyticsAccRemClosing", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidPartOrAnalyticsAccRevaluation As String
        Get
            Return ResourceManager.GetString("ValidPartOrAnalyticsAccRevaluation", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidPlCardSumm As String
        Get
            Return ResourceManager.GetString("ValidPlCardSumm", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidQWMoveDepsValues As String
        Get
            Return ResourceManager.GetString("ValidQWMoveDepsValues", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' ValidRemInAndOverExpPay is its own entry, separate from the overhead keys above.
    ''' </summary>
    Public ReadOnly Property ValidRemInAndOverExpPay As String
        Get
            Return ResourceManager.GetString("ValidRemInAndOverExpPay", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidSerialNumDelete As String
        Get
            Return ResourceManager.GetString("ValidSerialNumDelete", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidSettlAccAccount As String
        Get
            Return ResourceManager.GetString("ValidSettlAccAccount", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' ValidSummaVAT puts VAT at the end, unlike the VAT-prefixed keys further down, so it sorts
    ''' within the Valid block.
    ''' </summary>
    Public ReadOnly Property ValidSummaVAT As String
        Get
            Return ResourceManager.GetString("ValidSummaVAT", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ValidUserPeriod As String
        Get
            Return ResourceManager.GetString("ValidUserPeriod", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' ValueDoesNotExistInTheListWithName returns stored text only. Any name or list a message
    ''' shows is inserted by the caller.
    ''' </summary>
    Public ReadOnly Property ValueDoesNotExistInTheListWithName As String
        Get
            Return ResourceManager.GetString("ValueDoesNotExistInTheListWithName", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' The Variance keys are Account, Date, Sum and TransitAccount. VarianceSum uses a single m,
    ''' unlike the Summ keys elsewhere.
    ''' </summary>
    Public ReadOnly Property VarianceAccount As String
        Get
            Return ResourceManager.GetString("VarianceAccount", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property VarianceDate As String
        Get
            Return ResourceManager.GetString("VarianceDate", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property VarianceSum As String
        Get
            Return ResourceManager.GetString("VarianceSum", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property VarianceTransitAccount As String
        Get
            Return ResourceManager.GetString("VarianceTransitAccount", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' VATAcc follows VarianceTransitAccount because of case-insensitive order ("var" before
    ''' "vat").
    ''' </summary>
    Public ReadOnly Property VATAcc As String
        Get
            Return ResourceManager.GetString("VATAcc", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' VATcalctypeIsRequired has lowercase calctype, unlike VATCalculationReport. The literal must
    ''' keep that casing.
    ''' </summary>
    Public ReadOnly Property VATcalctypeIsRequired As String
        Get
            Return ResourceManager.GetString("VATcalctypeIsRequired", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property VATCalculationReport As String
        Get
            Return ResourceManager.GetString("VATCalculationReport", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' VATCorrectionExistsOnDateForMTAndAcc and VATCorrectionExistsOnDateForParty are separate
    ''' entries with a shared prefix.
    ''' </summary>
    Public ReadOnly Property VATCorrectionExistsOnDateForMTAndAcc As String
        Get
            Return ResourceManager.GetString("VATCorrectionExistsOnDateForMTAndAcc", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property VATCorrectionExistsOnDateForParty As String
        Get
            Return ResourceManager.GetString("VATCorrectionExistsOnDateForParty", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property VATIncludedInCost As String
        Get
            Return ResourceManager.GetString("VATIncludedInCost", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' VATInclusionMethod, VATInclusionMethodIncludeInVATTurn and
    ''' VATInclusionMethodNotIncludeInVATTurn are three independent keys. The longer names are not
    ''' suffixes the getter adds.
    ''' </summary>
    Public ReadOnly Property VATInclusionMethod As String
        Get
            Return ResourceManager.GetString("VATInclusionMethod", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property VATInclusionMethodIncludeInVATTurn As String
        Get
            Return ResourceManager.GetString("VATInclusionMethodIncludeInVATTurn", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property VATInclusionMethodNotIncludeInVATTurn As String
        Get
            Return ResourceManager.GetString("VATInclusionMethodNotIncludeInVATTurn", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' VATPayer and VATIncludedInCost are plain lookups in the VAT group.
    ''' </summary>
    Public ReadOnly Property VATPayer As String
        Get
            Return ResourceManager.GetString("VATPayer", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property VATSummVariance As String
        Get
            Return ResourceManager.GetString("VATSummVariance", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' The digits belong to the key name. The property only returns whatever text is stored under
    ''' this exact name.
    ''' </summary>
    Public ReadOnly Property VersionChangeTo701 As String
        Get
            Return ResourceManager.GetString("VersionChangeTo701", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' This key differs from VersionChangeTo701 only in its suffix. The two are independent
    ''' entries, and either one can be missing without affecting the other.
    ''' </summary>
    Public ReadOnly Property VersionChangeToX As String
        Get
            Return ResourceManager.GetString("VersionChangeToX", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' ViewFormulas and ViewFormulaText are two entries, and neither is derived from the other.
    ''' </summary>
    Public ReadOnly Property ViewFormulas As String
        Get
            Return ResourceManager.GetString("ViewFormulas", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property ViewFormulaText As String
        Get
            Return ResourceManager.GetString("ViewFormulaText", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' VolPensParticipate uses the short Vol form, while VoluntaryPension and VoluntaryPercentSumm
    ''' spell the word out. A search must try both forms.
    ''' </summary>
    Public ReadOnly Property VolPensParticipate As String
        Get
            Return ResourceManager.GetString("VolPensParticipate", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property VoluntaryPension As String
        Get
            Return ResourceManager.GetString("VoluntaryPension", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property VoluntaryPercentSumm As String
        Get
            Return ResourceManager.GetString("VoluntaryPercentSumm", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' Wages and WagesContractType are separate entries sharing only a prefix.
    ''' </summary>
    Public ReadOnly Property Wages As String
        Get
            Return ResourceManager.GetString("Wages", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property WagesContractType As String
        Get
            Return ResourceManager.GetString("WagesContractType", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' Like every accessor here, this returns the stored text as is. Any placeholders in the text
    ''' are filled by the caller, not by this property.
    ''' </summary>
    Public ReadOnly Property WarningDeleteSelectedRows As String
        Get
            Return ResourceManager.GetString("WarningDeleteSelectedRows", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' WConfirmOperDeleteCalc and WConfirmOperDeletePaym differ only in their last part. Each needs
    ''' its own entry.
    ''' </summary>
    Public ReadOnly Property WConfirmOperDeleteCalc As String
        Get
            Return ResourceManager.GetString("WConfirmOperDeleteCalc", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property WConfirmOperDeletePaym As String
        Get
            Return ResourceManager.GetString("WConfirmOperDeletePaym", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' The WEntries keys are AccIsAccumulate, AccNotExist and ISNNotExist. They are independent
    ''' lookups.
    ''' </summary>
    Public ReadOnly Property WEntriesAccIsAccumulate As String
        Get
            Return ResourceManager.GetString("WEntriesAccIsAccumulate", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' WEntriesAccNotExist, like every key here, yields Nothing if no culture level holds it.
    ''' </summary>
    Public ReadOnly Property WEntriesAccNotExist As String
        Get
            Return ResourceManager.GetString("WEntriesAccNotExist", resourceCulture)
        End Get
    End Property

    Public ReadOnly Property WEntriesISNNotExist As String
        Get
            ' Any new accessor should follow the same pattern: a read-only property whose quoted
            ' key matches the resource entry exactly and that passes resourceCulture, so it
            ' follows the same culture rule as the rest.
            Return ResourceManager.GetString("WEntriesISNNotExist", resourceCulture)
        End Get
    End Property

End Module
End Namespace
