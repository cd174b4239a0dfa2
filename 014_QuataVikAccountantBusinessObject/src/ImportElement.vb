' Fills a new, empty database with its starting data through the BusinessObjectsServer given to
' the constructor and kept in mBOS. ImportDirectories parses a fixed list of XML files from the
' InitAcc folder beside the executable and imports every parsed item. ImportLocalParams writes
' default settings to mBOS.Params and then runs a chain of numbered New_Param_Values_* steps that
' add or overwrite more settings. ImportTemplates registers print templates for each document type
' from the Templates folder. Every method shares mBOS, and none of them catches errors, so the
' first exception stops the routine that raised it.
Imports QuataVik.Core
Imports QuataVik.Core.Exchange
Imports QuataVik.Core.Directories
Imports QuataVik.Accountant.BusinessObjects.Exchange
Imports QuataVik.Accountant.BusinessObjects.DirectoriesInner
Imports System.Data.SqlClient

''' <summary> клас процедур що виконуются при імпорті таблиць справочників у порожню базу допоміжні класи для BusinessObjectsServer</summary>
Public Class ImportElement
    ''' <summary>
    ''' Server that every method here works through: its Params, RSParams, Cache.Users and
    ''' Connection. It is set only in the constructor, and nothing checks it for Nothing, so a null
    ''' server fails at the first member access in whichever method runs first.
    ''' </summary>
    Private mBOS As BusinessObjectsServer

    Sub New(ByVal BOS As BusinessObjectsServer)
        mBOS = BOS
    End Sub

    ''' <summary> імпорт з директорій що входять у разом із зборкою</summary>
    Friend Sub ImportDirectory(ByVal fileName As String)
        ' ExchangeProcessor turns the XML file into a list of ParseResult, and each result carries
        ' the Item that does its own import. If the list is empty, the loop runs zero times and
        ' nothing is written.
        Dim processor As New ExchangeProcessor
        Dim rezList As List(Of ParseResult) = processor.Parse(fileName)
        For Each pr As ParseResult In rezList
            ' Every parsed item is imported with ImportMode.PreserveState into the database behind
            ' mBOS.
            pr.Item.Import(mBOS, ImportMode.PreserveState)
        Next
    End Sub
    ''' <summary> імпорт з директорій що входять у разом із зборкою</summary>
    Friend Sub ImportDirectories()
        ' The folder comes from the running application's directory with backslash separators, so
        ' the XML files must sit in an InitAcc subfolder next to the executable.
        Dim filePath As String = My.Application.Info.DirectoryPath & "\InitAcc\"

        ' The files are imported one at a time in exactly this order, each call finishing before
        ' the next starts. If one file's items depend on items from another, that file must stay
        ' later in the list. An exception from any file stops the remaining imports, because
        ' nothing here catches it.
        ImportDirectory(filePath & "Banks.xml")
        ImportDirectory(filePath & "PartType.xml")
        ImportDirectory(filePath & "Currencies.xml")
        ImportDirectory(filePath & "Comments.xml")
        ImportDirectory(filePath & "QntUnits.xml")
        ImportDirectory(filePath & "MaterGrp.xml")
        ImportDirectory(filePath & "ExchgRates.xml")
        ImportDirectory(filePath & "WTables.xml")
        ImportDirectory(filePath & "WIncomeTax.xml")
        ImportDirectory(filePath & "LOCATIONS.xml")
        ImportDirectory(filePath & "COUNTRIES.xml")
        ImportDirectory(filePath & "CPAClassifications.xml")
        ImportDirectory(filePath & "StdCOA.xml")
        ImportDirectory(filePath & "AccCorrs.xml")
        ImportDirectory(filePath & "Formulas.xml")
        ' Both formula files are imported, the plain one first and then this one, each through the
        ' same parse-and-import path.
        ImportDirectory(filePath & "Formulas0304.xml")
        ImportDirectory(filePath & "Patterns.xml")
        ImportDirectory(filePath & "Fees.xml")
        ImportDirectory(filePath & "Holds.xml")
        ImportDirectory(filePath & "SysFeesHolds.xml")
        ImportDirectory(filePath & "FATypes.xml")
    End Sub
    ''' <summary> імпорт локальних параметрів для нової бази</summary>
    Friend Sub ImportLocalParams()
        ' Reads mBOS.Params once into a local, and all assignments below go through that
        ' reference. Later, New_Param_Values_7014 reads CrVATAccount and DbVATAccount back, so
        ' those two must be assigned here before the chain at the end of this method runs.
        Dim params As ParamManager
        params = mBOS.Params
        params.EntriesTrans = 1 'послідовні 
        ' Records the schema version constant from DBManager as the database's own version at
        ' creation time.
        params.DBVersion = DBManagement.DBManager.DBVersion
        ' Date.Now.Date drops the time of day, so only the local calendar day of creation is
        ' stored.
        params.InstallDate = Date.Now.Date
        ' The period covers the whole current calendar year, 1 January to 31 December of the year
        ' the database is created. Only the general (-1) parameter slot is set.
        params.DateBegin(-1) = DateSerial(Date.Now.Year, 1, 1)
        params.DateEnd(-1) = DateSerial(Date.Now.Year, 12, 31)
        ' Two is the rounding setting applied to entries; the wage settings below use the same
        ' value for WgRoundDegree.
        params.RoundTrans = 2

        params.QuestWhenCloseWind(-1) = True
        params.FilterOnAccPart = False
        params.IgnoreEntrSumZero = False
        params.RemByDayOnRed = True
        params.VAT = 18

        ' The login and user are cleared to empty strings. The user is written by calling its
        ' set_RSUser accessor directly rather than through property syntax.
        mBOS.RSParams.RSLogin = ""
        mBOS.RSParams.set_RSUser("")
        params.CheckEntriesCorr = True
        'резервування бази
        params.AutoBackUp = True
        ' Automatic backup is turned on with an interval of 1 and no prompt. The separate
        ' OnlineBackUp and LocalBackUp switches are set later, in New_Param_Values_7001.
        params.AutoBackUpInterval = 1
        params.BackUpPrompt = False
        'Інфо про підприємство
        params.CompanyName = ""
        params.CompanyAddress = ""
        params.ManagerPost = ""
        params.ManagerName = ""
        params.ChiefAccountantPost = ""
        params.ChiefAccountantName = ""
        params.StateRegister = ""
        params.TaxCode = ""
        params.CashierName = ""
        'нумерація
        params.PayOrdNumber = "001"
        params.MTInvoiceNumber = "001"
        params.MTInvoiceRetailNumber = "001"
        params.MTIncomeNumber = "001"
        params.MTExpenseNumber = "001"
        params.MTMoveNumber = "001"
        params.ComplectNumber = "001"
        params.ConversNumber = "001"
        params.Phone = ""
        params.MemOrderNumber = "001"
        params.ReceivedSerNum = "001"
        params.MTInventoryNum = "001"
        params.CompanyBusAddr = ""
        params.SyntAccRevaluationNumber = "001"
        params.PartnerRevaluationNumber = "001"
        params.SyntAccPartGroupRevaluationNumber = "001"
        params.CheckSyntheticSubAccountCode = False
        params.MTRevaluationNumber = "001"
        params.MTPurchaseOrderNumber = "001"
        params.MTInvoiceUnitNumber = "001"

        ' Every fixed-asset document counter starts at "001", like the other document counters
        ' above.
        params.FAPURNumber = "001"
        params.FAPPPNumber = "001"
        params.FAPIONumber = "001"
        params.FAAMTNumber = "001"
        params.FAMOVNumber = "001"
        params.FATMPNumber = "001"
        params.FARIONumber = "001"
        params.FARECNumber = "001"
        params.FARVLNumber = "001"
        params.FAPRTNumber = "001"
        params.FASTRNumber = "001"
        params.FAOFFNumber = "001"
        params.FAStockTakingNumber = "001"

        ' Built by string concatenation, with only the month left unpadded. Months 1 to 9 give
        ' text of the form year-M-01, and months 10 to 12 give year-MM-01; the day is always 01.
        params.WgCalcDate = Date.Now.Year & "-" & Date.Now.Month & "-" & "01"
        params.WgCalcSalaryAtOnce = True
        ' Wage calculation defaults are fixed literals: 3 for WgVacationMonthQTY, 20 for
        ' WgIncomeTaxPercent, 2 for WgRoundDegree and 21 for WgAverageCoeff.
        params.WgVacationMonthQTY = 3
        params.WgIncomeTaxPercent = 20
        params.WgRoundDegree = 2
        params.WgAverageCoeff = 21
        'номера документів
        params.FeeHoldNumber = "001"
        params.AutoFeeHoldNumber = "001"
        params.VacationCalcNumber = "001"
        params.SocBenefitCalcNumber = "001"
        params.VacCompensationNumber = "001"
        params.AbsencesNumber = "001"
        params.PaymentNumber = "001"
        params.PaymentFromAccountNumber = "001"
        params.WGSyntEntriesNumber = "001"
        params.WGInitialDataNumber = "001"
        'наст номера та коди
        params.NextInvNum = "00001"
        params.NextPartner = "0001"
        params.NextMaterial = "00001"
        params.NextService = "001"
        params.NextEmployee = "0001"

        params.FromAdvanceHolder1Act = 20
        params.FromAdvanceHolder2Act = 10
        params.QWIncomeNumber = "001"
        params.QWExploitNumber = "001"
        params.QWMoveNumber = "001"
        params.QWOffNumber = "001"
        params.MTOvExpNumber = "001"
        params.InvoiceForPayNumber = "001"
        params.DraftSelected = False 'показувати сторінку добору з чернеток
        params.EditSalaryTax = False

        params.SocCode = ""
        ' Decimal division keeps the quotient exact: 7142857 / 1000000 gives 7.142857, and the
        ' next line gives 7.638889.
        params.MinimumWage = CDec(7142857) / 1000000
        params.MinimumWageWithPension = CDec(7638889) / 1000000
        ' 738255 / 100000 = 7.38255, on the same scale as the two values above.
        params.NewMinimumWageWithPension = CDec(738255) / 100000
        params.WgAvgCoeffForWorkersCompensation = CDec(21)
        ' The literal 30.4 is a Double, and CDec turns it into Decimal so it has the same type as
        ' the coefficient above.
        params.WgAvgCoeffForMaternityBenefit = CDec(30.4)
        params.WgNewBenefitAvgCaclDate = DateSerial(2015, 1, 1)
        ' CDate(Nothing) yields Date's default value, Date.MinValue, so no real registration date
        ' is set.
        params.StateRegDate = CDate(Nothing)
        params.SupplierBook = ""
        params.WgMandatoryPercent = 5
        ' Each mandatory-percent setting has a New* companion set right beside it: 5 beside 2.5,
        ' and 5 beside 7.5.
        params.NewWgMandatoryPercent = 2.5
        params.WgBudgetMandatoryPercent = 5
        params.NewWgBudgetMandatoryPercent = 7.5
        ' The / operator divides as floating point, so these store 25000 and 12500.
        params.WgBudgetMaxPayment = 50000 / 2
        params.NewWgEmployeeMaxPayment = 50000 / 4
        params.WgEmployerVolPercReduce = 5
        params.WgDateOfPensionSystem = DateSerial(2011, 6, 1)
        params.WgInversCalcWithPension = False
        params.WgUseHRSystem = False
        'рахунки по замовчуванню
        params.SettlAccount = "1210-01"
        params.TransitAccount = "1190"
        params.IncomeAccount = "8130"
        params.ExpensesAccount = "8220"
        params.CrVATAccount = "3330"
        params.DbVATAccount = "3340"
        params.MTSaleIncomeAcc = "6110-01"
        params.MTRetailSaleIncomeAcc = "6110-02"
        params.MTSaleExpenseAcc = "7210"
        params.ConversionIncAcc = "8140"
        params.ConversionExpAcc = "8240"
        params.IBCreditAccount = "1410"
        params.IBDebetAccount = "3110"
        params.MTAccount = "1610-01"

        params.FAPartnerAccPur = "3113"
        params.FARECExpAccount = "8290"
        params.FARVLBalAccount = "5420"
        params.FAOFFPRTExpAcc = "7215"
        ' Off-balance accounts use codes with an O- prefix, unlike the numeric codes above.
        params.QWOffBalanceAcc = "O-947"
        params.OffBalanceCorAcc = "O-999"
        params.VarianceAcc = "1699"
        params.RvlAcc = "8190"
        params.ProfitsAccFromFASale = "6110-04"

        ' DepositMTAcc and DepositServAcc share the same code, and so do SaleDbAccount,
        ' RetailSaleDbAcc and IBCreditAccount.
        params.CreditForMTAcc = "3110"
        params.CreditForServAcc = "3114"
        params.DepositMTAcc = "1480"
        params.DepositServAcc = "1480"
        params.GetDepositAcc = "3120"
        params.SaleDbAccount = "1410"
        params.RetailSaleDbAcc = "1410"
        params.ReturnFromCustomerIncAcc = "6120"

        ' Customs accounts start empty and have no default code.
        params.CustomsFeeSyntAccount = ""
        params.CustomsDutySyntAccount = ""
        params.CustomsValueSyntAccount = ""

        ' Runs last so that the numbered steps can overwrite any value assigned above.
        AllNew_Param_Values_StartingWithVersion_6043()
    End Sub

    ''' <summary>
    ''' Runs the numbered steps in ascending numeric order, so a later step wins wherever two steps
    ''' set the same value. AnalyticsCount is set by 6201 and then forced to 0 by 6206.
    ''' InvoiceForPayNumber is set in ImportLocalParams and again by 6204. 6107 reassigns
    ''' RetailSaleDbAcc and MTRetailSaleIncomeAcc to the same codes ImportLocalParams gave them.
    ''' </summary>
    Friend Sub AllNew_Param_Values_StartingWithVersion_6043()
        New_Param_Values_6043()
        New_Param_Values_6046()
        New_Param_Values_6047()
        New_Param_Values_6048()
        New_Param_Values_6101()
        New_Param_Values_6105()
        New_Param_Values_6107()
        New_Param_Values_6109()
        New_Param_Values_6110()
        New_Param_Values_6113()
        New_Param_Values_6201()
        New_Param_Values_6204()
        New_Param_Values_6206()
        New_Param_Values_6209()
        New_Param_Values_7001()
        New_Param_Values_7004()
        New_Param_Values_7006()
        New_Param_Values_7007()
        New_Param_Values_7008()
        New_Param_Values_7010()
        New_Param_Values_7011()
        New_Param_Values_7014()

        'Розширюй цю функцію для всіх доданих параметрів, що мають бути певні для іншої НЕ останньої версії ніж будеш додавати в  Param_Values
    End Sub

    ''' <summary>
    ''' Index -1 is the general slot of this indexed setting. 7004 and 7010 show that the same kind
    ''' of indexer also takes a UserID for per-user values.
    ''' </summary>
    Friend Sub New_Param_Values_6043()
        mBOS.Params.DefaultStorage(-1) = ""
    End Sub
    Friend Sub New_Param_Values_6046()
        With mBOS.Params
        End With
    End Sub

    Friend Sub New_Param_Values_6047()
        mBOS.Params.SpreadsheetMode(-1) = False
    End Sub

    Friend Sub New_Param_Values_6048()
        With mBOS.Params
        End With
    End Sub

    ''' <summary>
    ''' Group counters start at five characters. Automatic exchange-rate import is switched on, and
    ''' the minimum fixed-asset group sum is set to 1000.
    ''' </summary>
    Friend Sub New_Param_Values_6101()
        'номера груп матеріалів, послуг, активів
        With mBOS.Params
            .NextPartGroup = "00001"
            .NextMTGroup = "00001"
            .ImportExchangeRates = True
            .FAGroupMinSumm = 1000
        End With
    End Sub

    Friend Sub New_Param_Values_6105()
        mBOS.Params.MTReturnFromCustNumber = "001"
    End Sub

    ''' <summary>
    ''' The first With block fills the general (-1) slots of the cash-register settings. The second
    ''' sets plain settings, including DiscountUse, which is read from existing data.
    ''' </summary>
    Friend Sub New_Param_Values_6107()
        With mBOS.Params
            .ASECRCheckItemCode(-1) = "1"
            .ASECRCheckItemName(-1) = "1"
            .ECROperator(-1) = ""
            .ECROperatorPassword(-1) = ""
            .SaveDocBeforePrintECRCheck(-1) = True
            .DefaultCash(-1) = ""
        End With
        With mBOS.Params

            .RetailSaleDbAcc = "1410"
            .MTRetailSaleIncomeAcc = "6110-02"
            .MTReturnToSupNumber = "001"
            .CopyDocumentEntries = True
            .ShowPartIdentAccounts = False
            ' Takes its value from a database query rather than a literal, so this step needs a
            ' working connection and an existing MTINVOICELIST table.
            .DiscountUse = GetDiscountUse()
        End With
    End Sub

    Friend Sub New_Param_Values_6109()
        'нумерація прибуткових ордерів рембригадників
        With mBOS.Params
            .MTIncomeRemNumber = "00001"
            .DefaultBankAcquiringAccount = "1412"
        End With
    End Sub

    Friend Sub New_Param_Values_6110()
        mBOS.Params.QWIncomeRemNumber = "00001"
    End Sub

    Friend Sub New_Param_Values_6113()
        With mBOS.Params
        End With
    End Sub

    Friend Sub New_Param_Values_6201()
        With mBOS.Params
            ' Gives 2 in public-sector mode and 0 otherwise. When the whole chain runs, 6206 later
            ' sets the value to 0 in both cases.
            .AnalyticsCount = If(SettingsHelper.IsPublicSector, 2, 0)
            .EntriesWithBand = False
        End With
    End Sub

    Friend Sub New_Param_Values_6204()
        mBOS.Params.InvoiceForPayNumber = "001"
    End Sub
    
    Friend Sub New_Param_Values_6206()
        With mBOS.Params
            ' This unconditional 0 overwrites the value chosen by 6201 whenever both steps run in
            ' sequence.
            .AnalyticsCount = 0
            .NextAnalyticGroup1 = ""
            .RSGEExportAsMaterialCodes = "1"
            .RSGEExportAsMaterialNames = "1"
            .DeComplectNumber = "001"
        End With
    End Sub

    Friend Sub New_Param_Values_6209()
        With mBOS.Params
            .ReconcilationStatementNumber = "001"
            .ShowPartnerTaxCode = False
        End With

    End Sub


    Friend Sub New_Param_Values_7001()
        'нумерація
        With mBOS.Params
            .MTImportDeclarationNumber = "001"
            .HRInOrderNumber = "001"
            .HRTransferOrderNumber = "001"
            .WGAffirmWagesDocNumber = "001"
            ' Both backup switches start off. They are distinct settings from AutoBackUp, which
            ' ImportLocalParams turns on.
            .OnlineBackUp = False
            .LocalBackUp = False
            .LocalBackUpPath = ""
            .FilterPopupModeExcel(-1) = True
        End With
    End Sub

    Friend Sub New_Param_Values_7004()
        With mBOS.Params
            ' The general slot is set to False first, and then each user whose Admin flag is True
            ' gets True in their own slot. If there are no admin rows, only the general False
            ' remains. Users created after this runs are not covered here.
            .AllowEditCodeOfDirectories(-1) = False
            ' Users come from mBOS.Cache, so the cache must already hold the user rows when this
            ' step runs.
            For Each User As UsersRow In mBOS.Cache.Users.GetList()
                If (User.Admin = True) Then
                    .AllowEditCodeOfDirectories(User.UserID) = True
                End If
            Next
            .MTVATCorrectionNumber = "001"
        End With
    End Sub

    Friend Sub New_Param_Values_7006()
        With mBOS.Params
            ' ETL participation is off by default, both for the database and for the general (-1)
            ' export default.
            .DBParticipateInETL = False
            .ForETLExportDefaultValue(-1) = False
            .TransitAccForVacCalc = ""
        End With
    End Sub

    Friend Sub New_Param_Values_7007()
        With mBOS.Params
            ' Exclusive mode starts off, with an empty message.
            .DBExclusiveMode = False
            .DBExclusiveModeMsg = String.Empty
        End With
    End Sub

    Friend Sub New_Param_Values_7008()
        With mBOS.Params
        End With
    End Sub

    Friend Sub New_Param_Values_7010()
        With mBOS.Params
            ' Same pattern as 7004: False in the general slot, then True for each admin user
            ' listed in the cache.
            .AllowGroupDelete(-1) = False
            For Each User As UsersRow In mBOS.Cache.Users.GetList()
                If (User.Admin = True) Then
                    .AllowGroupDelete(User.UserID) = True
                End If
            Next
        End With
    End Sub

    Friend Sub New_Param_Values_7011()
        With mBOS.Params
            .AllowDiscountInPurchase = False
            .DefaultBuyer(-1) = "" 'значення що використовуватиметься в перевірках
            .WgEmployeeSocialTaxPercent = 2
            .WgEmployerSocialTaxPercent = 2
            .WgEmployerSocialTaxExpenseAcc = ""
            ' The employee and employer social tax percents both start at 2. The expense account
            ' starts empty, with a fixed start date beside it.
            .WgSocTaxBeginDate = DateSerial(2019, 1, 1)
        End With
    End Sub

    Friend Sub New_Param_Values_7014()
        With mBOS.Params
            ' Copies whatever the ordinary VAT accounts hold at this moment. When called from
            ' ImportLocalParams, that makes the import VAT accounts "3330" (credit) and "3340"
            ' (debit).
            .CrImportVATAccount = .CrVATAccount
            .DbImportVATAccount = .DbVATAccount
        End With
    End Sub

    ''' <summary>
    ''' Returns True when at least one MTINVOICELIST row has fDISCOUNT above zero, and False
    ''' otherwise. TOP(1) limits the read to a single row, since only row existence matters.
    ''' ExecuteReader needs the connection from mBOS.Connection() to be open already; this method
    ''' neither opens nor closes it.
    ''' </summary>
    Private Function GetDiscountUse() As Boolean
        Using cmd As New SqlCommand
            cmd.Connection = mBOS.Connection()
            cmd.CommandText = "SELECT TOP(1) fDISCOUNT FROM MTINVOICELIST WHERE fDISCOUNT > 0 "
            Using reader As SqlDataReader = cmd.ExecuteReader()
                ' Returning inside both Using blocks still disposes the reader and then the
                ' command before control leaves the function.
                Return reader.HasRows
            End Using
        End Using
    End Function

    ''' <summary>
    ''' For each document type, this looks up the type's template code, registers the main template
    ''' under that code, and registers variants under the code with ".1", ".2" and so on appended. A
    ''' variant with no explicit name is named after its document type. Many variant names use the
    ''' format "{0}({1})", the document type's name followed by a lowercased resource text in
    ''' parentheses.
    ''' </summary>
    Friend Sub ImportTemplates()
        Dim filePath As String = My.Application.Info.DirectoryPath & "\Templates\"
        Dim tempProvider As New TemplatesDataProvider(mBOS, 0, "D")
        Dim provider2 As New PrintTemplatesTypesDataProvider(mBOS)
        Dim templCode As String = ""
        Dim innTemplCode As String
        ' Lowercased once here and reused as the parenthesised suffix in each of the "{0}({1})"
        ' variant names below.
        Dim lower As String = QuataVik.Core.Resources.Simple.ToLower()

        ' Run once, before the first GetTemplateTypeCode lookup, so that every lookup below goes
        ' through the same provider.
        provider2.Execute(Nothing)
        ' docType is a Byte, so every type value assigned below, including the raw numbers such as
        ' 105 and 145, must lie between 0 and 255.
        Dim docType As Byte = DocumentType.MemOrderDoc
        templCode = provider2.GetTemplateTypeCode(docType)
        ImportTemplate(tempProvider, templCode, docType, filePath & "MemOrd.repx")
        ' The ".1" suffix keeps this variant's code distinct from the main entry while both share
        ' the same document type.
        ImportTemplate(tempProvider, templCode & ".1", docType, filePath & "MemOrdInner.repx", String.Format("{0}({1})", DecodeDocType(docType, False), lower))

        docType = DocumentType.PayOrdDoc
        templCode = provider2.GetTemplateTypeCode(docType)
        ImportTemplate(tempProvider, templCode, docType, filePath & "PayOrd.repx")
        ' One document type can carry both a report layout (.repx) and a Word file (.docx), each
        ' under its own code.
        ImportTemplate(tempProvider, templCode & ".1", docType, filePath & "PayOrd.docx")

        docType = DocumentType.CashInDoc
        templCode = provider2.GetTemplateTypeCode(docType)
        ImportTemplate(tempProvider, templCode, docType, filePath & "CashIn.repx")
        ImportTemplate(tempProvider, templCode & ".1", docType, filePath & "CashIn.docx")

        docType = DocumentType.CashOutDoc
        templCode = provider2.GetTemplateTypeCode(docType)
        ImportTemplate(tempProvider, templCode, docType, filePath & "CashOut.repx")
        ImportTemplate(tempProvider, templCode & ".1", docType, filePath & "CashOut.docx")

        docType = DocumentType.ReceivedServiceDoc
        templCode = provider2.GetTemplateTypeCode(docType)
        ImportTemplate(tempProvider, templCode, docType, filePath & "RecServ.repx")
        ImportTemplate(tempProvider, templCode & ".1", docType, filePath & "RecServInner.repx", String.Format("{0}({1})", DecodeDocType(docType, False), lower))

        docType = DocumentType.CurrencyConversionDoc
        templCode = provider2.GetTemplateTypeCode(docType)
        ImportTemplate(tempProvider, templCode, docType, filePath & "CurrConv.repx")

        docType = DocumentType.SyntAccRevaluationDoc
        templCode = provider2.GetTemplateTypeCode(docType)
        ImportTemplate(tempProvider, templCode, docType, filePath & "AccRvl.repx")

        docType = DocumentType.PartnerRevaluationDoc
        templCode = provider2.GetTemplateTypeCode(docType)
        ImportTemplate(tempProvider, templCode, docType, filePath & "PartRvl.repx")

        docType = DocumentType.SyntAccPartGroupRevaluationDoc
        templCode = provider2.GetTemplateTypeCode(docType)
        ImportTemplate(tempProvider, templCode, docType, filePath & "AccPartGroupRvl.repx")

        docType = DocumentType.ReconciliationDoc
        templCode = provider2.GetTemplateTypeCode(docType)
        ImportTemplate(tempProvider, templCode, docType, filePath & "Reconciliation.repx")
        ImportTemplate(tempProvider, templCode & ".1", docType, filePath & "ReconciliationCompressed.repx", String.Format("{0}({1})", DecodeDocType(docType, False), lower))

        ' Invoices have five entries, the main code plus ".1" to ".4", mixing .repx and .docx
        ' files, with explicit names taken from resources.
        docType = DocumentType.MTInvoiceDoc 'invoice
        templCode = provider2.GetTemplateTypeCode(docType)
        ImportTemplate(tempProvider, templCode, docType, filePath & "MTInv.repx")
        ImportTemplate(tempProvider, templCode & ".1", docType, filePath & "WaybillRealization.repx", QuataVik.Core.Resources.WayBill)
        ImportTemplate(tempProvider, templCode & ".2", docType, filePath & "MTInv.docx")
        ImportTemplate(tempProvider, templCode & ".3", docType, filePath & "WaybillRealization.docx", QuataVik.Core.Resources.WayBill)

        ImportTemplate(tempProvider, templCode & ".4", docType, filePath & "Invoice.repx", QuataVik.Core.GE.Resources.InvoicePrintTempName)

        docType = DocumentType.MTInvoiceUnitGEDoc 'invoice group mode
        templCode = provider2.GetTemplateTypeCode(docType)
        ImportTemplate(tempProvider, templCode, docType, filePath & "InvoiceG.repx")

        docType = DocumentType.MTReturnFromCustomerDoc 'return from customer
        templCode = provider2.GetTemplateTypeCode(docType)
        ImportTemplate(tempProvider, templCode, docType, filePath & "MTReturn.repx", Accountant.BusinessObjects.Resources.Resources.MatOperReturn)
        ImportTemplate(tempProvider, templCode & ".1", docType, filePath & "WaybillMTReturn.repx", QuataVik.Core.Resources.WayBill)
        ImportTemplate(tempProvider, templCode & ".2", docType, filePath & "MTReturn.docx", Accountant.BusinessObjects.Resources.Resources.MatOperReturn)
        ImportTemplate(tempProvider, templCode & ".3", docType, filePath & "WaybillMTReturn.docx", QuataVik.Core.Resources.WayBill)

        docType = DocumentType.MTReturnToSupplierDoc 'return to supplier
        templCode = provider2.GetTemplateTypeCode(docType)
        ImportTemplate(tempProvider, templCode, docType, filePath & "RetToSupp.repx", Accountant.BusinessObjects.Resources.Resources.DocMTReturnToSupplier)

        docType = DocumentType.InvoiceForPayDoc 'invoice for payment
        templCode = provider2.GetTemplateTypeCode(docType)
        ImportTemplate(tempProvider, templCode, docType, filePath & "InvForPay.repx")

        docType = DocumentType.MTInvoiceRetailDoc 'retail sale
        templCode = provider2.GetTemplateTypeCode(docType)
        ImportTemplate(tempProvider, templCode, docType, filePath & "MTInvRtl.repx")

        ' The retail check variant reuses the retail-sale code from just above and gets suffix
        ' ".1".
        ImportTemplate(tempProvider, templCode & ".1", docType, filePath & "MTCheck.repx", QuataVik.Core.Resources.MTCheck)

        docType = DocumentType.MTMoveDoc 'move
        templCode = provider2.GetTemplateTypeCode(docType)
        ImportTemplate(tempProvider, templCode, docType, filePath & "MTMov.repx")
        ImportTemplate(tempProvider, templCode & ".1", docType, filePath & "MTMovInner.repx", String.Format("{0}({1})", DecodeDocType(docType, False), lower))
        ' The name holds two lowercased resource texts in one pair of parentheses, separated by a
        ' slash.
        ImportTemplate(tempProvider, templCode & ".2", docType, filePath & "MTMov2.repx", String.Format("{0}({1}/{2})", DecodeDocType(docType, False), QuataVik.Core.Resources.MTTAccSalePrice.ToLower, QuataVik.Core.Resources.Summa.ToLower))
        ImportTemplate(tempProvider, templCode & ".3", docType, filePath & "WaybillMTMove.repx", QuataVik.Core.Resources.WayBill)
        ImportTemplate(tempProvider, templCode & ".4", docType, filePath & "WaybillMTMove.docx", QuataVik.Core.Resources.WayBill)

        ImportTemplate(tempProvider, templCode & ".5", docType, filePath & "MTMoveGroupedByParties.repx", Accountant.BusinessObjects.Resources.Resources.MTMoveGroupedTemplate)

        docType = DocumentType.MTIncomeDoc 'income
        templCode = provider2.GetTemplateTypeCode(docType)
        ImportTemplate(tempProvider, templCode, docType, filePath & "MTInc.repx")
        ImportTemplate(tempProvider, templCode & ".1", docType, filePath & "MTIncInner.repx", String.Format("{0}({1})", DecodeDocType(docType, False), lower))

        docType = DocumentType.MTExpenseDoc 'expense
        templCode = provider2.GetTemplateTypeCode(docType)
        ImportTemplate(tempProvider, templCode, docType, filePath & "MTExp.repx")
        ImportTemplate(tempProvider, templCode & ".1", docType, filePath & "MTExpInner.repx", String.Format("{0}({1})", DecodeDocType(docType, False), lower))

        docType = DocumentType.MTComplectationDoc 'complectation
        templCode = provider2.GetTemplateTypeCode(docType)
        ImportTemplate(tempProvider, templCode, docType, filePath & "MTCompl.repx")
        ImportTemplate(tempProvider, templCode & ".1", docType, filePath & "MTComplectationWithoutParty.repx", Accountant.BusinessObjects.Resources.Resources.MTComplectationWithoutParty)
        docType = DocumentType.MTDeComplectationDoc 'decomplectation
        templCode = provider2.GetTemplateTypeCode(docType)
        ImportTemplate(tempProvider, templCode, docType, filePath & "MTDeCompl.repx")

        docType = DocumentType.MTOverheadExpDoc 'overhead expense
        templCode = provider2.GetTemplateTypeCode(docType)
        ImportTemplate(tempProvider, templCode, docType, filePath & "MTOvrHdExp.repx")

        docType = DocumentType.MTRevaluationDoc 'revaluation
        templCode = provider2.GetTemplateTypeCode(docType)
        ImportTemplate(tempProvider, templCode, docType, filePath & "MTRvl.repx")
        ImportTemplate(tempProvider, templCode & ".1", docType, filePath & "MTRvlExt.repx", String.Format("{0}({1})", DecodeDocType(docType, False), QuataVik.Core.Resources.Extended.ToLower))
        docType = DocumentType.MTStockTakingDoc 'stock taking
        templCode = provider2.GetTemplateTypeCode(docType)
        ImportTemplate(tempProvider, templCode, docType, filePath & "MTStTakLst.repx", Accountant.BusinessObjects.Resources.Resources.MTStockTakingListShort)
        ImportTemplate(tempProvider, templCode & ".1", docType, filePath & "MTColSt.repx", Accountant.BusinessObjects.Resources.Resources.MTCollationStatementShort)
        ImportTemplate(tempProvider, templCode & ".2", docType, filePath & "MTColStInner.repx", String.Format("{0}({1})", DecodeDocType(docType, False), lower))

        docType = DocumentType.QWIncomeDoc
        templCode = provider2.GetTemplateTypeCode(docType)
        ImportTemplate(tempProvider, templCode, docType, filePath & "QWInc.repx")
        ImportTemplate(tempProvider, templCode & ".1", docType, filePath & "QWIncInner.repx", String.Format("{0}({1})", DecodeDocType(docType, False), lower))

        docType = DocumentType.QWExploitDoc
        templCode = provider2.GetTemplateTypeCode(docType)
        ImportTemplate(tempProvider, templCode, docType, filePath & "QWExp.repx")
        ImportTemplate(tempProvider, templCode & ".1", docType, filePath & "QWExpInner.repx", String.Format("{0}({1})", DecodeDocType(docType, False), lower))

        docType = DocumentType.QWMoveDoc
        templCode = provider2.GetTemplateTypeCode(docType)
        ImportTemplate(tempProvider, templCode, docType, filePath & "QWMov.repx")
        docType = DocumentType.QWOffDoc
        templCode = provider2.GetTemplateTypeCode(docType)
        ImportTemplate(tempProvider, templCode, docType, filePath & "QWOff.repx")

        docType = DocumentType.WG_SocBenefitCalcDoc 'benefit
        templCode = provider2.GetTemplateTypeCode(docType)
        ImportTemplate(tempProvider, templCode, docType, filePath & "BenCalc.repx")

        'Табель
        docType = 105
        templCode = provider2.GetTemplateTypeCode(docType)
        ImportTemplate(tempProvider, templCode, docType, filePath & "WTimesheet.xls", Accountant.BusinessObjects.Resources.Resources.ShowTemplatesCaption5)

        'Виплати з рахунків довіреної особи
        docType = DocumentType.WG_PaymentsFromAccDoc
        templCode = provider2.GetTemplateTypeCode(docType)
        ImportTemplate(tempProvider, templCode, docType, filePath & "WG_PaymentsFromAccountPrint.repx", Accountant.BusinessObjects.Resources.Resources.WgOperPaymentsFromAcc)

        'Друк Суплантативного утримання
        docType = DocumentType.WG_AutoFeeHoldDoc
        templCode = provider2.GetTemplateTypeCode(docType)
        ImportTemplate(tempProvider, templCode, docType, filePath & "WG_AutoFeeHoldPrint.repx", Accountant.BusinessObjects.Resources.Resources.WgOperAutoFees)


        docType = DocumentType.WG_PaymentDoc
        templCode = provider2.GetTemplateTypeCode(docType)
        ImportTemplate(tempProvider, templCode, docType, filePath & "PayList.repx", Accountant.BusinessObjects.Resources.Resources.PayList)
        ImportTemplate(tempProvider, templCode & ".1", docType, filePath & "PayListIDNumber.docx", String.Format("{0}({1})", Accountant.BusinessObjects.Resources.Resources.PayList, Accountant.BusinessObjects.Resources.Resources.SocCardShort.ToLower))

        'наказ про зарахування
        docType = DocumentType.HR_InOrderDoc
        templCode = provider2.GetTemplateTypeCode(docType)
        ImportTemplate(tempProvider, templCode, docType, filePath & "InOrder.repx", Accountant.BusinessObjects.Resources.Resources.HRInOrder)

        'наказ про вивільнення
        docType = DocumentType.HR_OffOrderDoc
        templCode = provider2.GetTemplateTypeCode(docType)
        ImportTemplate(tempProvider, templCode, docType, filePath & "OffOrder.repx", Accountant.BusinessObjects.Resources.Resources.HROffOrder)

        docType = DocumentType.FAPIO_PuttingIntoOperationDoc 'output
        templCode = provider2.GetTemplateTypeCode(docType)
        ImportTemplate(tempProvider, templCode, docType, filePath & "FAPIO.repx")

        docType = DocumentType.FAStockTakingDoc 'stock taking
        ' This block stores its code in innTemplCode. templCode keeps the previous type's code
        ' until the next block assigns it again.
        innTemplCode = provider2.GetTemplateTypeCode(docType)
        ImportTemplate(tempProvider, innTemplCode, docType, filePath & "FAStTakLst.repx", Accountant.BusinessObjects.Resources.Resources.FAStockTakingListShort)
        ImportTemplate(tempProvider, innTemplCode & ".1", docType, filePath & "FAColSt.repx", Accountant.BusinessObjects.Resources.Resources.FACollationStatementShort)

        docType = DocumentType.FATMP_TemporaryDemountingDoc 'transport
        templCode = provider2.GetTemplateTypeCode(docType)
        ImportTemplate(tempProvider, templCode, docType, filePath & "FATMP.repx")

        docType = DocumentType.FAMOV_MovementDoc 'move
        templCode = provider2.GetTemplateTypeCode(docType)
        ImportTemplate(tempProvider, templCode, docType, filePath & "FAMOV.repx")

        docType = DocumentType.FAREC_ReconstructionDoc  'enlisting
        templCode = provider2.GetTemplateTypeCode(docType)
        ImportTemplate(tempProvider, templCode, docType, filePath & "FAREC.repx")

        docType = DocumentType.FAPUR_PurchaseDoc
        templCode = provider2.GetTemplateTypeCode(docType)
        ImportTemplate(tempProvider, templCode, docType, filePath & "FAPUR.repx")

        docType = DocumentType.FAPPP_PurchasePuttingDoc 'purchase
        templCode = provider2.GetTemplateTypeCode(docType)
        ' The same file is imported under more than one type code: FAPUR.repx here and for FAPUR,
        ' FAPIO.repx here as ".1" and for FAPIO, FAMOV.repx for FAMOV and FARIO, and FAOFF.repx
        ' for FAOFF and FAPRT.
        ImportTemplate(tempProvider, templCode, docType, filePath & "FAPUR.repx", Accountant.BusinessObjects.Resources.Resources.FAPUROp)
        ImportTemplate(tempProvider, templCode & ".1", docType, filePath & "FAPIO.repx", Accountant.BusinessObjects.Resources.Resources.FAPIOOp)

        docType = DocumentType.FARIO_ReturnInOperationDoc 'internal move
        templCode = provider2.GetTemplateTypeCode(docType)
        ImportTemplate(tempProvider, templCode, docType, filePath & "FAMOV.repx")

        docType = DocumentType.FAOFF_WriteOffDoc  'write-off
        templCode = provider2.GetTemplateTypeCode(docType)
        ImportTemplate(tempProvider, templCode, docType, filePath & "FAOFF.repx")

        docType = DocumentType.FAPRT_PartialLiquidationDoc  'unfit
        templCode = provider2.GetTemplateTypeCode(docType)
        ImportTemplate(tempProvider, templCode, docType, filePath & "FAOFF.repx")

        docType = 140 'Employee personal paper
        templCode = provider2.GetTemplateTypeCode(docType)
        ImportTemplate(tempProvider, templCode, docType, filePath & "EmplPersonalPaper.docx", Accountant.BusinessObjects.Resources.Resources.EmplPersonalPaper)

        docType = 100 'financial report form 1
        templCode = provider2.GetTemplateTypeCode(docType)
        ImportTemplate(tempProvider, templCode, docType, filePath & "FinForm1.xls", Accountant.BusinessObjects.Resources.Resources.FinacialReport1)
        docType = 122 'financial report form 2
        templCode = provider2.GetTemplateTypeCode(docType)
        ImportTemplate(tempProvider, templCode, docType, filePath & "FinForm2.xls", Accountant.BusinessObjects.Resources.Resources.Form02)
        docType = 123 'financial report form 3
        templCode = provider2.GetTemplateTypeCode(docType)
        ImportTemplate(tempProvider, templCode, docType, filePath & "FinForm3.xls", Accountant.BusinessObjects.Resources.Resources.Form03)
        docType = 126 'IncomeTax
        templCode = provider2.GetTemplateTypeCode(docType)
        ImportTemplate(tempProvider, templCode, docType, filePath & "IncomeTax.xls", Accountant.BusinessObjects.Resources.Resources.WgIncomeTaxReport)

        docType = 145 'SocialTax
        templCode = provider2.GetTemplateTypeCode(docType)
        ' Takes its display name from the same resource as the type 126 entry above, so the two
        ' entries differ by code and file, not by name.
        ImportTemplate(tempProvider, templCode, docType, filePath & "SocialTax.xls", Accountant.BusinessObjects.Resources.Resources.WgIncomeTaxReport)


        docType = 124 'financial report form 4
        templCode = provider2.GetTemplateTypeCode(docType)
        ' Registered last, after type 145; the raw type numbers in this part are not in numeric
        ' order.
        ImportTemplate(tempProvider, templCode, docType, filePath & "FinForm4.xls", Accountant.BusinessObjects.Resources.Resources.Form04)
    End Sub

    ''' <summary>
    ''' An empty Name is replaced by the document type's decoded name. Because Name is passed ByVal,
    ''' the replacement stays local to this method. Add creates the entry under Code, and
    ''' ImportFromFile then loads Path into the entry with that same Code, so Add must come first.
    ''' </summary>
    Private Sub ImportTemplate(ByVal provider As TemplatesDataProvider, ByVal Code As String, ByVal DocType As Byte, ByVal Path As String, Optional ByVal Name As String = "")
        With provider
            If Name = "" Then
                Name = DecodeDocType(DocType, False)
            End If
            .Add(Code, Name, True, True, DocType, False)
            .ImportFromFile(Code, Path)
        End With

    End Sub


End Class
