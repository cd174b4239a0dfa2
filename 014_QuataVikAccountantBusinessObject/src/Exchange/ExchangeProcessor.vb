' Builds the catalog of record and document types the exchange layer can handle. The constructor
' calls the base constructor, then registers each type with a resource string that names it.
' Registrations cover shared core types, directory wrappers defined in this Exchange namespace,
' initial-remain records, and document and operation classes taken straight from the
' business-object namespace. Every registration in this class happens in the constructor, so all
' of them are in place by the time New returns.
Namespace Exchange
    Public Class ExchangeProcessor : Inherits Core.Exchange.ExchangeProcessorBase
#Region " Core Management "
        Public Sub New()
            ' MyBase.New must stay the first statement, as Visual Basic requires, so the base part
            ' is built before the first Register call reaches it.
            MyBase.New()
            ' Each call pairs a Type with a resource string. Shared concepts such as tree nodes,
            ' partners and banks take their string from Core.Resources, and accountant-specific
            ' ones from BusinessObjects.Resources.Resources. Making another type exchangeable
            ' means adding one Register call here with its type and caption.
            MyBase.Register(GetType(Core.Exchange.TreeNode), Core.Resources.TreeNode)
            MyBase.Register(GetType(QuataVik.Accountant.BusinessObjects.Exchange.ChartOfAccount), BusinessObjects.Resources.Resources.ChartOfAccount)
            MyBase.Register(GetType(QuataVik.Accountant.BusinessObjects.Exchange.Partner), Core.Resources.Partner)
            MyBase.Register(GetType(QuataVik.Accountant.BusinessObjects.Exchange.PartnerType), BusinessObjects.Resources.Resources.PartnerGroup)
            ' Service is passed as a class from the BusinessObjects namespace, not from Exchange.
            ' Material, most MT documents, the QW documents and FAStockTaking are registered the
            ' same way.
            MyBase.Register(GetType(QuataVik.Accountant.BusinessObjects.Service), Core.Resources.Service)
            MyBase.Register(GetType(QuataVik.Accountant.BusinessObjects.Exchange.ServicePriceList), BusinessObjects.Resources.Resources.ServPrices)
            ' Currency, ExchangeRate, Bank and, further down, Classifier come from Core.Exchange
            ' rather than from this namespace.
            MyBase.Register(GetType(Core.Exchange.Currency), Core.Resources.Currency)
            MyBase.Register(GetType(Core.Exchange.ExchangeRate), Core.Resources.ExchangeRate)
            MyBase.Register(GetType(Core.Exchange.Bank), Core.Resources.Bank)
            ' AccountInBank, AccCorr and the two AnalyticGroups types are wrappers defined in this
            ' namespace. Their Import methods validate attributes and forward the values to
            ' directory data providers.
            MyBase.Register(GetType(AccountInBank), Core.Resources.AccountInBank)
            MyBase.Register(GetType(QuataVik.Accountant.BusinessObjects.Exchange.CashDesk), Core.Resources.Cash)
            MyBase.Register(GetType(StdCom), Core.Resources.StandartComment)
            MyBase.Register(GetType(QuataVik.Accountant.BusinessObjects.Exchange.Formula), Core.Resources.Formula)
            MyBase.Register(GetType(QuataVik.Accountant.BusinessObjects.Exchange.Pattern), BusinessObjects.Resources.Resources.Pattern)
            MyBase.Register(GetType(AccCorr), BusinessObjects.Resources.Resources.AccCorr)
            MyBase.Register(GetType(AnalyticGroups1), BusinessObjects.Resources.Resources.AnalyticGroup1)
            MyBase.Register(GetType(AnalyticGroups2), BusinessObjects.Resources.Resources.AnalyticGroup2)
            MyBase.Register(GetType(QuataVik.Accountant.BusinessObjects.Material), BusinessObjects.Resources.Resources.MaterialValue)
            MyBase.Register(GetType(QuataVik.Accountant.BusinessObjects.Exchange.MaterGrp), BusinessObjects.Resources.Resources.MaterialGroup)
            MyBase.Register(GetType(QuataVik.Accountant.BusinessObjects.Exchange.MaterialPriceList), BusinessObjects.Resources.Resources.MTPrices)
            MyBase.Register(GetType(QuataVik.Accountant.BusinessObjects.Exchange.MTComplect), BusinessObjects.Resources.Resources.MTComplectPart)
            MyBase.Register(GetType(QuataVik.Accountant.BusinessObjects.Exchange.Storage), Core.Resources.Storage)
            MyBase.Register(GetType(QuataVik.Accountant.BusinessObjects.Exchange.QuantityUnit), BusinessObjects.Resources.Resources.QntUnit)
            MyBase.Register(GetType(QuataVik.Accountant.BusinessObjects.Exchange.PartnersMT), BusinessObjects.Resources.Resources.PartnersMTDirectory)
            ' FAType, FADepartment, FAGroup and FAInitValue are the FA directory types, each
            ' paired with its own caption, ahead of the FA operations registered later.
            MyBase.Register(GetType(QuataVik.Accountant.BusinessObjects.Exchange.FAType), BusinessObjects.Resources.Resources.FAType)
            MyBase.Register(GetType(QuataVik.Accountant.BusinessObjects.Exchange.FADepartment), BusinessObjects.Resources.Resources.FAStructDepartment)
            MyBase.Register(GetType(QuataVik.Accountant.BusinessObjects.Exchange.FAGroup), BusinessObjects.Resources.Resources.FAGroup)
            MyBase.Register(GetType(QuataVik.Accountant.BusinessObjects.Exchange.FAInitValue), BusinessObjects.Resources.Resources.FAInitSumm)
            ' Employee through IndividualPensionTax register employee, department, position,
            ' profession, fee, hold, tabel and tax types, each with its own caption.
            MyBase.Register(GetType(QuataVik.Accountant.BusinessObjects.Exchange.Employee), Core.Resources.Employee)
            MyBase.Register(GetType(QuataVik.Accountant.BusinessObjects.Exchange.WEmployeeOrder), BusinessObjects.Resources.Resources.EmplFessHolds)
            MyBase.Register(GetType(QuataVik.Accountant.BusinessObjects.Exchange.Department), BusinessObjects.Resources.Resources.Department)
            MyBase.Register(GetType(QuataVik.Accountant.BusinessObjects.Exchange.Position), Core.Resources.Position)
            MyBase.Register(GetType(QuataVik.Accountant.BusinessObjects.Exchange.Profession), BusinessObjects.Resources.Resources.Profession)
            MyBase.Register(GetType(QuataVik.Accountant.BusinessObjects.Exchange.WFee), BusinessObjects.Resources.Resources.Fee)
            MyBase.Register(GetType(QuataVik.Accountant.BusinessObjects.Exchange.WHold), BusinessObjects.Resources.Resources.Hold)
            MyBase.Register(GetType(QuataVik.Accountant.BusinessObjects.Exchange.SysFeeHold), BusinessObjects.Resources.Resources.SysFeesHold)
            MyBase.Register(GetType(QuataVik.Accountant.BusinessObjects.Exchange.WTabel), BusinessObjects.Resources.Resources.Tabel)
            MyBase.Register(GetType(QuataVik.Accountant.BusinessObjects.Exchange.IncomeTax), BusinessObjects.Resources.Resources.IncomeTax)
            MyBase.Register(GetType(QuataVik.Accountant.BusinessObjects.Exchange.PensionTax), BusinessObjects.Resources.Resources.PensionTax)
            MyBase.Register(GetType(QuataVik.Accountant.BusinessObjects.Exchange.IndividualPensionTax), BusinessObjects.Resources.Resources.IndividualPensionTax)
            MyBase.Register(GetType(QuataVik.Accountant.BusinessObjects.Exchange.Location), Core.Resources.Location)
            MyBase.Register(GetType(QuataVik.Accountant.BusinessObjects.Exchange.Country), Core.Resources.Country)
            MyBase.Register(GetType(Core.Exchange.Classifier), BusinessObjects.Resources.Resources.CNFEAClassifiers)
            ' initial remains
            MyBase.Register(GetType(AccountsInitialRem), BusinessObjects.Resources.Resources.InitialRems)
            ' The base AccountsInitialRem and its subclass PartnersInitialRem each get their own
            ' entry and caption. The subclass differs only by resolving PartnerCode to a partner
            ' ID before running the base Import.
            MyBase.Register(GetType(PartnersInitialRem), BusinessObjects.Resources.Resources.PartInitialRems)

            ' documents
            MyBase.Register(GetType(MemOrder), BusinessObjects.Resources.Resources.MemorialOrder)
            ' Banking
            MyBase.Register(GetType(ReceivedService), Core.Resources.BoughtServices)
            ' PayOrd and ReceivedService form the Banking group, and both take their captions from
            ' Core.Resources.
            MyBase.Register(GetType(PayOrd), Core.Resources.PaymentOrder)
            ' Cash
            MyBase.Register(GetType(CashIn), Core.Resources.CashInputOrder)
            MyBase.Register(GetType(CashOut), Core.Resources.CashOutputOrder)
            ' FC Operations
            MyBase.Register(GetType(CurrencyConversion), BusinessObjects.Resources.Resources.Conversion)
            ' The three revaluation types differ in what they revalue, as their captions show: a
            ' synthetic account, a partner, or an account group.
            MyBase.Register(GetType(SyntAccRevaluation), BusinessObjects.Resources.Resources.AccRevaluation)
            MyBase.Register(GetType(PartnerRevaluation), BusinessObjects.Resources.Resources.PartnerRevaluation)
            MyBase.Register(GetType(SyntAccPartGroupRevaluation), BusinessObjects.Resources.Resources.AccGroupRevaluation)
            ' Reconciliation
            MyBase.Register(GetType(Reconciliation), Core.Resources.ReconciliationStatement)

            ' Material Ops
            MyBase.Register(GetType(Accountant.BusinessObjects.MTInvoiceGE), BusinessObjects.Resources.Resources.MatOperRealization)
            ' Most material documents are BusinessObjects classes. MTOverheadExpense is taken from
            ' the Exchange namespace instead, and MTComplectation and MTDecomplectation are
            ' written unqualified.
            MyBase.Register(GetType(Accountant.BusinessObjects.MTInvoiceRetailGE), Core.Resources.DocInvoiceRetail)
            MyBase.Register(GetType(Accountant.BusinessObjects.MTInvoiceUnitGE), Core.Resources.Invoice)
            MyBase.Register(GetType(Accountant.BusinessObjects.MTReturnToSupplierGE), BusinessObjects.Resources.Resources.DocMTReturnToSupplier)
            MyBase.Register(GetType(Accountant.BusinessObjects.MTMoveGE), BusinessObjects.Resources.Resources.DocMTMove)
            MyBase.Register(GetType(Accountant.BusinessObjects.MTIncomeGE), Core.Resources.DocMTIncome)
            MyBase.Register(GetType(QuataVik.Accountant.BusinessObjects.MTReturnFromCustomer), BusinessObjects.Resources.Resources.DocMTReturnFromCustomer)
            MyBase.Register(GetType(Accountant.BusinessObjects.MTIncomeRem), BusinessObjects.Resources.Resources.DocMTIncomeRem)
            MyBase.Register(GetType(Accountant.BusinessObjects.MTExpense), Core.Resources.DocMTExpense)
            MyBase.Register(GetType(QuataVik.Accountant.BusinessObjects.Exchange.MTOverheadExpense), Core.Resources.DocMTOverheadExpenses)
            MyBase.Register(GetType(Accountant.BusinessObjects.MTImportDeclaration), BusinessObjects.Resources.Resources.DocMTImportDeclaration)
            MyBase.Register(GetType(MTComplectation), BusinessObjects.Resources.Resources.DocMTComplectation)
            MyBase.Register(GetType(MTDecomplectation), BusinessObjects.Resources.Resources.DocMTDeComplectation)
            MyBase.Register(GetType(QuataVik.Accountant.BusinessObjects.MTStockTaking), BusinessObjects.Resources.Resources.DocMTStockTaking)

            ' Quantity Wage Ops
            MyBase.Register(GetType(Accountant.BusinessObjects.QWIncome), BusinessObjects.Resources.Resources.DOcQWIncome)
            ' The QW types are all BusinessObjects classes and each has a caption of the form
            ' DocQW plus the operation.
            MyBase.Register(GetType(Accountant.BusinessObjects.QWIncomeRem), BusinessObjects.Resources.Resources.DocQWIncomeRem)
            MyBase.Register(GetType(Accountant.BusinessObjects.QWExploit), BusinessObjects.Resources.Resources.DocQWExploit)
            MyBase.Register(GetType(Accountant.BusinessObjects.QWOFF), BusinessObjects.Resources.Resources.DocQWOff)
            MyBase.Register(GetType(Accountant.BusinessObjects.QWMove), BusinessObjects.Resources.Resources.DocQWMove)

            ' Invoice For Pay
            MyBase.Register(GetType(InvoiceForPay), Core.Resources.InvoiceForPay)
            ' InvNum is registered under the FAPUROp caption. It opens the run of FA operation
            ' types, each matched to a caption ending in Op, which continues through FASTR.
            ' FAStockTaking closes the run as a BusinessObjects class.
            MyBase.Register(GetType(InvNum), BusinessObjects.Resources.Resources.FAPUROp)
            MyBase.Register(GetType(FAPPP_PurchasePutting), BusinessObjects.Resources.Resources.FAPPPOp)
            MyBase.Register(GetType(FAReconstuction), BusinessObjects.Resources.Resources.FARECOp)
            MyBase.Register(GetType(FARevaluation), BusinessObjects.Resources.Resources.FARVLOp)
            MyBase.Register(GetType(FAPartialLiquidation), BusinessObjects.Resources.Resources.FAPRTOp)
            MyBase.Register(GetType(FAMovement), BusinessObjects.Resources.Resources.FAMOVOpShort)
            MyBase.Register(GetType(FATemporaryDemounting), BusinessObjects.Resources.Resources.FATMPOp)
            MyBase.Register(GetType(FAPuttingIntoOperation), BusinessObjects.Resources.Resources.FAPIOOp)
            MyBase.Register(GetType(FAReturnInOperation), BusinessObjects.Resources.Resources.FARIOOp)
            MyBase.Register(GetType(FAWriteOff), BusinessObjects.Resources.Resources.FAOFFOp)
            MyBase.Register(GetType(FAAMT), BusinessObjects.Resources.Resources.FAAMTOp)
            MyBase.Register(GetType(FASTR), BusinessObjects.Resources.Resources.FASTROp)
            MyBase.Register(GetType(Accountant.BusinessObjects.FAStockTaking), BusinessObjects.Resources.Resources.FAStockTaking)

            ' Wage
            MyBase.Register(GetType(WGConstFeeHold), BusinessObjects.Resources.Resources.WgOperConstFees)
            ' The WG types cover wage operations named by their captions: constant and automatic
            ' fees, payments, vacation and benefit calculations, absences, entries, and payments
            ' from account.
            MyBase.Register(GetType(WGAutoFeeHold), BusinessObjects.Resources.Resources.WgOperAutoFees)
            MyBase.Register(GetType(WGPayments), BusinessObjects.Resources.Resources.WgOperPayments)
            MyBase.Register(GetType(WGVacationCalc), BusinessObjects.Resources.Resources.WgOperVacation)
            MyBase.Register(GetType(WGSocBenefitCalc), BusinessObjects.Resources.Resources.WgOperInsBenefitCalc)
            MyBase.Register(GetType(WGAbsences), BusinessObjects.Resources.Resources.Absences)
            MyBase.Register(GetType(WGSyntEntries), BusinessObjects.Resources.Resources.WgEntriesCaption)
            MyBase.Register(GetType(WGPaymentsFromAcc), BusinessObjects.Resources.Resources.WgOperPaymentsFromAcc)

            ' Personnel
            MyBase.Register(GetType(HRInOrder), BusinessObjects.Resources.Resources.HRInOrder)
            ' The HR order types are unqualified, and each uses a caption with the same name as
            ' the type.
            MyBase.Register(GetType(HRTransferOrder), BusinessObjects.Resources.Resources.HRTransferOrder)
            MyBase.Register(GetType(HROffOrder), BusinessObjects.Resources.Resources.HROffOrder)
            ' WGAffirmWages sits with the personnel orders but is qualified from the Exchange
            ' namespace and uses a wage-operation caption.
            MyBase.Register(GetType(QuataVik.Accountant.BusinessObjects.Exchange.WGAffirmWages), BusinessObjects.Resources.Resources.WgOperAffirmWages)


        End Sub
#End Region
    End Class
End Namespace
