' Translates the internal field identifiers used by document windows into localized display
' captions taken from several resource classes. A single function upper-cases the identifier and
' compares it, in order, against a long list of upper-cased literals. On the first matching Case
' it replaces the default result with a resource string, sometimes joined with other resource
' strings, punctuation or a digit. Identifiers that match nothing come back exactly as passed in,
' so a caller always gets some text to show. No state is kept between calls, and calls need no
' particular order.
Imports System.Windows.Documents
Imports QuataVik.Accountant.WPFClient.windowForEmailSend
Imports QuataVik.Accountant.WPFClient.windowForEmailSend.cEmailSend
Imports System.Reflection
Imports DevExpress.Pdf.Native
Imports System.Windows
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports DevExpress.Xpf.Spreadsheet
Imports DevExpress.Xpf.Core
Imports DevExpress.Office.Utils
Imports System.Text.RegularExpressions
Imports QuataVik.Accountant.WPFClient.windowTaskMail
Imports QuataVik.Accountant.WPFClient.windowArchAttachments
Imports DevExpress.XtraPrinting.Native
Imports QuataVik.Accountant.WPFClient.WPFWindowTransfersMatVals
Imports DevExpress.Xpf.Grid
Imports QuataVik.Accountant.WPFClient.controlTaxInvoice
Imports AccountantGE.BusinessObjects
Imports DevExpress.Spreadsheet
Imports System.Windows.Controls.Primitives
Imports DevExpress.Xpo
Imports DevExpress.Office.Drawing
Imports System.Security.Cryptography
Imports QuataVik.Accountant.WPFClient.windowRepPars
Imports DevExpress.XtraReports.UI
Imports QuataVik.Accountant.BusinessObjects
Imports System.Net
Imports DevExpress.Xpf.Charts
Imports AccountantGE.WPFClient
Imports QuataVik.Core.UI
Imports DevExpress.Utils
Imports QuataVik.Accountant.WPFClient.windowArmAccountant
Imports DaisyConnector.ServiceClient
Imports Kjs.AppLife.Update.Controller
Imports QuataVik.Accountant.WPFClient.modFunctions
Imports System.Xml.Serialization
Imports DevExpress.Utils.MVVM
Imports DevExpress.Xpf.Docking
Imports System.Windows.Threading
Imports QuataVik.Accountant.WPFClient.windowHistory
Imports QuataVik.Core.Builder.Businessobjects

Partial Module modDocumentWindow
    ''' <summary>
    ''' Returns the caption for one field identifier. The function name serves as the result
    ''' variable: it is preset to the input, then overwritten by the one Case that matches. Both the
    ''' input and each literal are upper-cased with the current culture, so "docnum", "DocNum" and
    ''' "DOCNUM" all reach the DocNumber caption. A Nothing argument raises a NullReferenceException
    ''' at the ToUpper call before any Case is tried, so callers must pass a string.
    ''' </summary>
    Public Function GetFieldName(ByVal fieldName As String) As String
        ' Presetting the result to the input is what gives unknown identifiers a fallback. For
        ' example, "MyCustomColumn" matches no Case and is returned unchanged. A new field
        ' therefore shows its raw identifier as its header until a Case for it is added here.
        GetFieldName = fieldName
        ' Select Case evaluates the Case expressions from top to bottom and stops at the first
        ' match. When the same upper-cased literal appears in two Case lines, only the earlier one
        ' decides the caption. Calling ToUpper on each literal at match time means the comparison
        ' does not depend on how the literal is capitalized in the source.
        Select Case fieldName.ToUpper
            ' The payer group and the receiver group below cover the same attributes: name,
            ' settlement account, bank code, bank name and tax code. Each maps one to one onto a
            ' Core resource, which keeps payer and receiver columns labelled in parallel on
            ' payment documents.
            Case "Partner".ToUpper
                GetFieldName = Core.Resources.Partner
            Case "DocNum".ToUpper
                GetFieldName = Core.Resources.DocNumber
            Case "PayerName".ToUpper
                GetFieldName = Core.Resources.PayerName
            Case "PayerSettlAcc".ToUpper
                GetFieldName = Core.Resources.PayerSettlAcc
            Case "PayerBankCode".ToUpper
                GetFieldName = Core.Resources.PayerBankCode
            Case "PayerBankName".ToUpper
                GetFieldName = Core.Resources.PayerBankName
            Case "PayerTaxCode".ToUpper
                GetFieldName = Core.Resources.PayerTaxCode
            Case "ReceiverName".ToUpper
                GetFieldName = Core.Resources.ReceiverName
            Case "ReceiverFullName".ToUpper
                GetFieldName = Core.Resources.ReceiverFullName
            ' The keys "PartnererName" and "PartnererFullName" are matched exactly as spelled. An
            ' input of "PartnerName" does not reach these Cases, falls through every Case, and
            ' comes back as raw text. Unlike the neighbouring payer and receiver keys, these
            ' captions come from the business-objects resource class rather than Core.
            Case "PartnererName".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.PartnerName
            Case "PartnererFullName".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.PartnerFullName
            Case "ReceiverSettlAcc".ToUpper
                GetFieldName = Core.Resources.ReceiverSettlAcc
            Case "ReceiverBankCode".ToUpper
                GetFieldName = Core.Resources.ReceiverBankCode
            Case "ReceiverBankName".ToUpper
                GetFieldName = Core.Resources.ReceiverBankName
            Case "ReceiverTaxCode".ToUpper
                GetFieldName = Core.Resources.ReceiverTaxCode
            Case "PaymentAim".ToUpper
                GetFieldName = Core.Resources.PaymentAim
            Case "CorrSyntAcc".ToUpper
                GetFieldName = Core.Resources.CorrAcc
            ' These plain analytic-group captions are reused at the end of the function. There
            ' they serve as the base for the Code and Caption variants, which add a lower-cased
            ' Code or Name in parentheses. Changing these resources therefore changes those
            ' headers too.
            Case "AnalyticGroup1".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.AnalyticGroup1
            Case "AnalyticGroup2".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.AnalyticGroup2
            Case "Base".ToUpper
                GetFieldName = Core.Resources.Base
            Case "Attached".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.Appendix
            ' A comma-separated Case list lets several identifiers share one caption. "DocDate"
            ' and "Date" both display the DateWord text, so a grid that contains both columns
            ' shows two identical headers.
            Case "DocDate".ToUpper, "Date".ToUpper
                GetFieldName = Resources.DateWord
            Case "OrderDate".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.OrderDate
            Case "DocDateToSymbol".ToUpper
                GetFieldName = Core.Resources.DateInWords
            ' "Comment" and "TransComment" share one caption, so a transaction-level comment
            ' column cannot be told apart from the document comment by its header.
            Case "Comment".ToUpper, "TransComment".ToUpper
                GetFieldName = Resources.Comment
            Case "Summ".ToUpper
                GetFieldName = Resources.Summa
            Case "SumInWords".ToUpper
                GetFieldName = Core.Resources.SummaInWords
            ' Three keys share the SummAMD caption, including both the double-m and single-m
            ' spellings. The same pairing appears for "SummCur" and "SumCur" just below, so either
            ' naming used by a data source gets the same header.
            Case "SummAMD".ToUpper, "SumAMD".ToUpper, "SumNCC".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.SummAMD
            Case "SumInWordsAMD".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.SummaInWordsAMD
            ' The "_En" keys select the English-words variants of the amount-in-words captions,
            ' pairing with SumInWordsAMD and SumInWordsCur. Matching is done on the whole string,
            ' so the underscore is part of the key, and "SumInWordsAMDEn" would not match.
            Case "SumInWordsAMD_En".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.SummaInWordsNCCEng
            Case "SummCur".ToUpper, "SumCur".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.SummaCur
            Case "Aim".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.AimPass
            Case "NPassport".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.NPassport
            Case "SumInWordsCur".ToUpper
                GetFieldName = Core.Resources.SummaInWordsCur
            Case "SumInWordsCur_En".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.SummaInWordsCurEng
            Case "CurrencyName".ToUpper
                GetFieldName = Core.Resources.CurrencyName
            Case "CurrencyCode".ToUpper
                GetFieldName = Core.Resources.CurrencyCode
            Case "CompanyName".ToUpper
                GetFieldName = Core.Resources.CompanyName
            ' "TaxCode" takes Resources.OptionsTaxCode. The same resource is the base of the
            ' numbered TaxCode1 to TaxCode11 keys, the TaxPayerID key, and the Name_TaxPayerID
            ' composite further down, so all of them change together.
            Case "TaxCode".ToUpper
                GetFieldName = Resources.OptionsTaxCode
            Case "StorageIncome".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.InStorage
            Case "StorageExpense".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.OutStorage
            Case "MTList".ToUpper '7777 # 659,
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.MTLIST
            Case "MTListExt".ToUpper '7777 # 659
                ' This Case mixes + and & when building the caption. In Visual Basic, & has lower
                ' precedence than +, so "(" + the lower-cased Extended text is joined first.
                ' Because every operand is a string, the result equals plain concatenation. If
                ' MTLIST were "Materials" and Extended were "Extended", the caption would be
                ' "Materials(extended)", with no space before the parenthesis.
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.MTLIST & "(" + Core.Resources.Extended.ToLower() & ")"
            ' Material and fixed-asset column lists share one caption, so the key alone decides
            ' nothing about which list is labelled.
            Case "MTColStList".ToUpper, "FAColStList".ToUpper
                GetFieldName = Core.Resources.MTColStList
            Case "Code".ToUpper
                GetFieldName = Resources.Code
            Case "UnitBrief".ToUpper
                GetFieldName = Core.Resources.Unit
            Case "Quantity".ToUpper
                GetFieldName = Resources.Quantity
            Case "IncomeAcc".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.InputAcc
            Case "ExpenseAcc".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.OutputAcc
            Case "Price".ToUpper
                GetFieldName = Core.Resources.Price
            Case "DiscountPercent".ToUpper
                GetFieldName = Core.Resources.DiscountPercent
            Case "EntriesList".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.Transactions
            ' "Trans" yields the fixed text "N/N" instead of a resource string, so this header
            ' reads the same whatever the user interface language is.
            Case "Trans".ToUpper
                GetFieldName = "N/N"
            ' For each side of an entry, the account-code column and the amount column share one
            ' caption. "SyntAccountCodeDb" and "DBSumm" both show Debit, and their Cr counterparts
            ' both show Credit. The currency-code and party columns that follow keep separate
            ' captions per side.
            Case "SyntAccountCodeDb".ToUpper, "DBSumm".ToUpper
                GetFieldName = Core.Resources.Debit
            Case "SyntAccountCodeCr".ToUpper, "CRSumm".ToUpper
                GetFieldName = Core.Resources.Credit
            Case "CurrCodeDb".ToUpper
                GetFieldName = Core.Resources.CurrDb
            Case "CurrCodeCr".ToUpper
                GetFieldName = Core.Resources.CurrCr
            Case "PartDb".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.PartDb
            Case "PartCr".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.PartCr
            ' The caption is built as Code, a slash, then Name, with no spaces. With captions
            ' "Code" and "Name" the header reads "Code/Name".
            Case "CodeCaption".ToUpper
                GetFieldName = Resources.Code & "/" & Resources.Name
            ' Accountant and chief-accountant keys are folded together. Both post keys show
            ' AccountantPost, and both name keys show ChAccFIO.
            Case "AccountantPost".ToUpper, "ChiefAccountantPost".ToUpper
                GetFieldName = Core.Resources.AccountantPost
            Case "AccountantName".ToUpper, "ChiefAccountantFIO".ToUpper
                GetFieldName = Core.Resources.ChAccFIO
            ' The "Eng" suffix here has no underscore, unlike the "_En" keys above. Each spelling
            ' is a separate key and must be passed exactly as written, apart from letter case.
            Case "RoundRateName".ToUpper
                GetFieldName = Core.Resources.DegreeOfRound
            Case "RoundRateNameEng".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.DegreeOfRoundEng
            Case "ManagerPost".ToUpper
                GetFieldName = QuataVik.Core.Resources.ManagerPost
            Case "ManagerName".ToUpper
                GetFieldName = QuataVik.Core.Resources.ManagerFIO
            Case "Bank".ToUpper
                GetFieldName = Core.Resources.Bank
            ' Resources.Name serves these three keys. It is also joined into CodeCaption and
            ' Name_TaxPayerID, and lower-cased inside every analytic "Caption" variant at the end.
            ' Editing that resource changes all of those headers at once.
            Case "Name".ToUpper, "Caption".ToUpper, "AccTypeCaption".ToUpper
                GetFieldName = Resources.Name
            Case "FullName".ToUpper, "FullCaption".ToUpper
                GetFieldName = Core.Resources.FullCaption
            Case "FirstName".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.FirstName
            Case "LastName".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.LastName
            Case "MiddleName".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.MiddleName
            Case "Address".ToUpper
                GetFieldName = Core.Resources.Address
            Case "SettlementAccount".ToUpper
                GetFieldName = Core.Resources.SettlementAccount
            Case "StateRegNumber".ToUpper
                GetFieldName = Core.Resources.OptionsStateRegister
            Case "Passport".ToUpper
                GetFieldName = Core.Resources.Passport
            Case "Contract".ToUpper
                GetFieldName = Core.Resources.Contract
            Case "ContractDate".ToUpper
                GetFieldName = Core.Resources.ContractDate
            ' RowNumber and SupBookRowN both resolve to the RowN caption. The combined
            ' "SupBookNPageNRowN" key uses its own resource instead of joining the three separate
            ' captions.
            Case "RowNumber".ToUpper
                GetFieldName = Core.Resources.RowN
            Case "Buyer".ToUpper
                GetFieldName = Core.Resources.Buyer
            Case "Supplier".ToUpper
                GetFieldName = Core.Resources.Supplier
            Case "SupBookNPageNRowN".ToUpper
                GetFieldName = Core.Resources.SupBookNPageNRowN
            ' PartnerAcc takes the MatakararAccount resource from the business-objects class. This
            ' is the only Case that uses that resource.
            Case "PartnerAcc".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.MatakararAccount
            Case "Allower".ToUpper
                GetFieldName = Core.Resources.Allower
            Case "Mediator".ToUpper
                GetFieldName = Core.Resources.Mediator
            Case "SupBookN".ToUpper
                GetFieldName = Core.Resources.SupBookN
            Case "SupBookPageN".ToUpper
                GetFieldName = Core.Resources.PageN
            Case "SupBookRowN".ToUpper
                GetFieldName = Core.Resources.RowN
            ' "Response" and "IncomePersonInChargeCaption" both show the Stockkeeper caption. The
            ' similar key "Respons" further down maps to a different resource, so a one-letter
            ' difference in the key selects a different header.
            Case "Response".ToUpper
                GetFieldName = Core.Resources.Stockkeeper
            Case "InvoiceNumber".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.InvoiceNumber
            ' "Cost" reuses the Price caption, so Cost and Price columns read the same. The
            ' currency variant "CostCur" uses its own PriceCur resource.
            Case "Cost".ToUpper
                GetFieldName = Core.Resources.Price
            Case "CostCur".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.PriceCur
            Case "Department".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.Department
            Case "IncomePersonInChargeCaption".ToUpper
                GetFieldName = Core.Resources.Stockkeeper
            Case "PersonInChargeCaption".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.PersonInChargeCaption
            Case "PersonInChargeCode".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.PersonInChargeCode
            Case "QWList".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.QWLIST
            ' Two total keys share TotalSum. The currency total appends a space and the
            ' lower-cased WithCurr text: if TotalSum were "Total" and WithCurr were "In Currency",
            ' the header would be "Total in currency". "TotalSummCur" instead uses the separate
            ' CommonSummaCur resource, so the two currency totals may read differently.
            Case "TotalSumm".ToUpper, "TotalDSumm".ToUpper
                GetFieldName = Core.Resources.TotalSum
            Case "TotalCurDSumm".ToUpper
                GetFieldName = Core.Resources.TotalSum & " " & QuataVik.Accountant.BusinessObjects.Resources.Resources.WithCurr.ToLower()
            Case "TotalSummCur".ToUpper
                GetFieldName = Core.Resources.CommonSummaCur
            Case "Storage".ToUpper
                GetFieldName = Core.Resources.Storage
            Case "SyntAcc".ToUpper
                GetFieldName = Core.Resources.Account
            ' The old and new cost captions come from different resource classes (business objects
            ' and Core). Each must be edited in its own class.
            Case "OldCost".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.OldCost
            Case "NewCost".ToUpper
                GetFieldName = Core.Resources.NewPrice
            Case "MTIncomeSumm".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.MTIncomeSumm
            Case "DistributedSumm".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.DistributedSumm
            Case "Trust".ToUpper
                GetFieldName = Core.Resources.Trust
            Case "Machine".ToUpper
                GetFieldName = Core.Resources.Machine
            Case "Demand".ToUpper
                GetFieldName = Core.Resources.Demand
            Case "General".ToUpper
                GetFieldName = Resources.General
            Case "Expenses".ToUpper
                GetFieldName = Core.Resources.Expenses
            Case "ReceivedSumms".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.ReceivedSumms
            ' "BaseDoc" and "DocDescr" share the BaseDoc caption.
            Case "BaseDoc".ToUpper, "DocDescr".ToUpper
                GetFieldName = Core.Resources.BaseDoc
            Case "DocumentType".ToUpper
                GetFieldName = Resources.DocumentType
            Case "Document".ToUpper
                GetFieldName = Resources.Document
            Case "DatePeriod".ToUpper
                GetFieldName = Resources.DatePeriod
            Case "ExpenseRepPerson".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.ExpenseRepPerson
            ' Company name and address are joined with a comma and no space. With "Company" and
            ' "Address" the header is "Company,Address".
            Case "CompanyName_Address".ToUpper
                GetFieldName = Core.Resources.CompanyName & "," & Core.Resources.Address
            ' The numbered date and sum keys append the digit directly, with no separator: "Date2"
            ' gives DateWord followed by "2". This differs from the TaxCode keys, which insert an
            ' underscore. Only numbers 1 to 3 have Cases, so "Date4" falls through and is returned
            ' as raw text.
            Case "Date1".ToUpper
                GetFieldName = Resources.DateWord & "1"
            Case "Date2".ToUpper
                GetFieldName = Resources.DateWord & "2"
            Case "Date3".ToUpper
                GetFieldName = Resources.DateWord & "3"
            Case "Summ1".ToUpper
                GetFieldName = Resources.Summa & "1"
            Case "Summ2".ToUpper
                GetFieldName = Resources.Summa & "2"
            Case "Summ3".ToUpper
                GetFieldName = Resources.Summa & "3"
            Case "Total".ToUpper
                GetFieldName = Resources.Total
            ' "InitRem" and "StartRem" share one opening-remainder caption. The closing remainder
            ' is served by the "EndRem" Case just after ExpSumm.
            Case "InitRem".ToUpper, "StartRem".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.InitRem
            Case "ExpSumm".ToUpper
                GetFieldName = Core.Resources.ExpSumm

            Case "EndRem".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.EndRem
            Case "RowCountInWords".ToUpper
                GetFieldName = Core.Resources.RowCountInWords
            Case "RowCountInWordsEng".ToUpper
                GetFieldName = Core.Resources.RowCountInWordsEng
            ' The inventory-count totals come in accounting and actual forms. Each quantity and
            ' value has in-words and English in-words variants, all taken from Core resources with
            ' no composition.
            Case "TotalActualQuantity".ToUpper
                GetFieldName = Core.Resources.TotalActualQuantity
            Case "TotalActualQuantityInWords".ToUpper
                GetFieldName = Core.Resources.TotalActualQuantityInWords
            Case "TotalActualQuantityInWordsEng".ToUpper
                GetFieldName = Core.Resources.TotalActualQuantityInWordsEng
            Case "TotalActualValue".ToUpper
                GetFieldName = Core.Resources.TotalActualValue
            Case "TotalActualValueInWords".ToUpper
                GetFieldName = Core.Resources.TotalActualValueInWords
            Case "TotalActualValueInWordsEng".ToUpper
                GetFieldName = Core.Resources.TotalActualValueInWordsEng
            Case "TotalAccQuantity".ToUpper
                GetFieldName = Core.Resources.TotalAccQuantity
            Case "TotalAccValue".ToUpper
                GetFieldName = Core.Resources.TotalAccValue
            ' The commission member captions share one name resource and one position resource and
            ' append "1" or "2". For example, "CommissionMember2Name" becomes CommissionMemberName
            ' followed by "2". Only two members have Cases; a third member's key would come back
            ' unchanged.
            Case "CommissionHeadName".ToUpper
                GetFieldName = Core.Resources.CommissionHeadName
            Case "CommissionHeadPosition".ToUpper
                GetFieldName = Core.Resources.CommissionHeadPosition
            Case "CommissionMember1Name".ToUpper
                GetFieldName = Core.Resources.CommissionMemberName & "1"
            Case "CommissionMember1Position".ToUpper
                GetFieldName = Core.Resources.CommissionMemberPosition & "1"
            Case "CommissionMember2Name".ToUpper
                GetFieldName = Core.Resources.CommissionMemberName & "2"
            Case "CommissionMember2Position".ToUpper
                GetFieldName = Core.Resources.CommissionMemberPosition & "2"
            ' These are the row-level accounting and actual quantity and value columns that the
            ' totals above summarise. Each maps directly to a Core resource.
            Case "AccQty".ToUpper
                GetFieldName = Core.Resources.AccQTY
            Case "AccValue".ToUpper
                GetFieldName = Core.Resources.AccValue
            Case "ActualQTY".ToUpper
                GetFieldName = Core.Resources.ActualQTY
            Case "ActualValue".ToUpper
                GetFieldName = Core.Resources.ActualValue
            ' These fixed-asset keys draw from the business-objects resource class. Their resource
            ' names mostly carry an FA prefix even where the key does not, for example "MakeYear"
            ' maps to FAMakeYear.
            Case "FASerialNumber".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.FASerialNumber
            Case "FAInvNum".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.FAInvNum
            Case "FAInvNums".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.FAInvNums
            Case "FAPersonInCharge".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.FAPersonInCharge
            Case "ExpAcc".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.ExpAcc
            Case "FAStructDepartment".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.FAStructDepartment
            ' The key "PersionInChargePost" is matched exactly as spelled, as is its resource. The
            ' input "PersonInChargePost" would not reach it.
            Case "PersionInChargePost".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.PersionInChargePost
            Case "MakeYear".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.FAMakeYear
            Case "IncomeDate".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.IncomeDate
            Case "AccSumm".ToUpper
                GetFieldName = Core.Resources.AccSumm
            Case "ActualSumm".ToUpper
                GetFieldName = Core.Resources.ActualSumm
            ' Surplus and deficit are each described by quantity, value and sum. The six row-level
            ' keys here are followed by six matching "Total" keys, each with its own Core
            ' resource.
            Case "SurplusQty".ToUpper
                GetFieldName = Core.Resources.SurplusQty
            Case "SurplusValue".ToUpper
                GetFieldName = Core.Resources.SurplusValue
            Case "SurplusSumm".ToUpper
                GetFieldName = Core.Resources.SurplusSumm
            Case "DeficitQty".ToUpper
                GetFieldName = Core.Resources.DeficitQty
            Case "DeficitValue".ToUpper
                GetFieldName = Core.Resources.DeficitValue
            Case "DeficitSumm".ToUpper
                GetFieldName = Core.Resources.DeficitSumm
            Case "TotalSurplusQuantity".ToUpper
                GetFieldName = Core.Resources.TotalSurplusQuantity
            Case "TotalSurplusValue".ToUpper
                GetFieldName = Core.Resources.TotalSurplusValue
            Case "TotalSurplusSumm".ToUpper
                GetFieldName = Core.Resources.TotalSurplusSumm
            Case "TotalDeficitQuantity".ToUpper
                GetFieldName = Core.Resources.TotalDeficitQuantity
            Case "TotalDeficitValue".ToUpper
                GetFieldName = Core.Resources.TotalDeficitValue
            Case "TotalDeficitSumm".ToUpper
                GetFieldName = Core.Resources.TotalDeficitSumm
            Case "ExploitDate".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.ExploitDate

            Case "TotalQty".ToUpper
                GetFieldName = Core.Resources.TotalQty
            ' Fixed-asset receiving and sending departments map to FADepartmentIn and
            ' FADepartmentOut.
            Case "DepartmentIn".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.FADepartmentIn
            Case "DepartmentOut".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.FADepartmentOut
            ' These label keys have Core resources with the same names, so the key and the
            ' resource name correspond one to one.
            Case "AddressLabel".ToUpper
                GetFieldName = Core.Resources.AddressLabel
            Case "TaxCodeStateRegNumPassportLabel".ToUpper
                GetFieldName = Core.Resources.TaxCodeStateRegNumPassportLabel
            Case "TaxCodeStateRegNumPassport".ToUpper
                GetFieldName = Core.Resources.TaxCodeStateRegNumPassport
            Case "LegalAddresses".ToUpper
                GetFieldName = Core.Resources.LegalAddresses
            Case "DocumentsTotalLabel".ToUpper
                GetFieldName = Core.Resources.DocumentsTotalLabel
            Case "TotalCost".ToUpper
                GetFieldName = Core.Resources.TotalCost
            Case "TotalCostCur".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.TotalCostCur
            ' "MTComplectation" maps to the resource for complectation with party, and the
            ' "WithoutParty" key maps to its counterpart. The key without a suffix therefore means
            ' the with-party variant.
            Case "Complect".ToUpper
                GetFieldName = Core.Resources.Complect
            Case "MTComplectation".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.MTComplectWithParty
            Case "MTComplectationWithoutParty".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.MTComplectationWithoutParty
            Case "List".ToUpper
                GetFieldName = Core.Resources.List
            ' "PassportNum", "Passport", "NPassport" and "FAPassport" each take a different
            ' resource, so these four passport-like columns get distinct headers.
            Case "PassportNum".ToUpper
                GetFieldName = Core.Resources.PassportNum
            Case "FAType".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.FAType
            Case "FABrand".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.FABrand
            Case "UseFulLife".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.FAUsfulLife
            Case "UseFulLifeRem".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.FAUseFulLifeRem
            ' These are the fixed-asset balance figures: total balance cost, amortisation and
            ' current balance cost. They come from business-objects resources whose names differ
            ' from the keys, for example "AmortSumm" maps to FAAmortCost.
            Case "TotalBalCost".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.FATotalBalanceCost
            Case "AmortSumm".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.FAAmortCost
            Case "CurrentBalCost".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.FACurrentBalanceCost
            Case "FAPassport".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.FAPassport
            ' "DocType" shares the DocumentType caption with the "DocumentType" key handled
            ' earlier.
            Case "DocType".ToUpper
                GetFieldName = Resources.DocumentType
            Case "IncomeDate".ToUpper
                GetFieldName = Core.Resources.IncomeDate
            ' These are the balance sums before and after an operation, the written-off balance,
            ' and the calculated and written-off depreciation sums. Each has a one-to-one
            ' business-objects resource.
            Case "BalSumBeforeOp".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.BalSumBeforeOp
            Case "BalSumAfterOp".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.BalSumAfterOp
            Case "BalSumOff".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.BalSumOff
            Case "CalcDepSum".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.CalcDepSum
            Case "WrittenOffDepSum".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.WrittenOffDepSum
            Case "QntUnit".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.QntUnit
            Case "Value".ToUpper
                GetFieldName = Core.Resources.Value
            ' "BeforeRec" and "AfterRec" map to the BeforeReconstruction and AfterReconstruction
            ' captions.
            Case "BeforeRec".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.BeforeReconstruction
            Case "AfterRec".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.AfterReconstruction
            Case "Payer".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.Payer
            Case "RecTO".ToUpper
                GetFieldName = Core.Resources.RecTO
            Case "UserDescription".ToUpper
                GetFieldName = Core.Resources.UserDescription
            Case "Position".ToUpper
                GetFieldName = Core.Resources.Position
            Case "Profession".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.Profession
            ' Month and Year are joined with a slash and no spaces, giving a header such as
            ' "Month/Year".
            Case "Month_Year".ToUpper
                GetFieldName = Core.Resources.Month & "/" & Core.Resources.Year
            ' The average-wage keys select wage-calculation captions. Several of them map to
            ' resources with a Wg prefix, so the resource name cannot always be inferred from the
            ' key.
            Case "IncludeInAvg".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.IncludeInAvg
            Case "AverageWagesList".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.WgAverageWages
            Case "TotalFor12Months".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.TotalFor12Months
            Case "Formula".ToUpper
                GetFieldName = Core.Resources.Formula
            Case "SummWithPartial".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.SummWithPartial
            Case "VacationSumm".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.VacationSumm
            ' The three vacation-month keys map to WgVacationCurrMonth, WgVacationNextMonth and
            ' WgVacationThirdMonth. A key for a fourth month would fall through unchanged.
            Case "CurrMonth".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.WgVacationCurrMonth
            Case "NextMonth".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.WgVacationNextMonth
            Case "ThirdMonth".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.WgVacationThirdMonth

            Case "Month".ToUpper
                GetFieldName = Core.Resources.Month
            Case "Days".ToUpper
                GetFieldName = Core.Resources.Days
            Case "Employee".ToUpper
                GetFieldName = Core.Resources.Employee
            ' "Section" uses the short SectionShort form of the caption.
            Case "Section".ToUpper
                GetFieldName = Core.Resources.SectionShort
            Case "Year".ToUpper
                GetFieldName = Core.Resources.Year
            ' The directory keys use the NameFromDirectory resources, which are separate from the
            ' plain Name and FullName captions.
            Case "NameDir".ToUpper
                GetFieldName = Core.Resources.NameFromDirectory
            Case "FullNameDir".ToUpper
                GetFieldName = Core.Resources.FullNameFromDirectory
            Case "ItemList".ToUpper
                GetFieldName = Resources.ItemList
            Case "BenefitSumm".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.BenefitSumm
            Case "VacComensationSumm".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.VacComensationSumm
            ' This key builds its header from four resources. It joins Month and Year with a
            ' slash, adds a space, then joins AtEmployer and AtNationBudget with a slash. For
            ' example: "Month/Year Employer/Budget".
            Case "Month_AtEmpl_AtNatBudget".ToUpper
                GetFieldName = Core.Resources.Month & "/" & Core.Resources.Year & " " & QuataVik.Accountant.BusinessObjects.Resources.Resources.AtEmployer & "/" & QuataVik.Accountant.BusinessObjects.Resources.Resources.AtNationBudget
            Case "Groove".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.Groove
            Case "EmplList".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.WgRepEmployList
            Case "SocCard".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.SocCardNumforPayList
            ' "InOrderDate" maps to EmplDateOn, and "GivenBy" maps to GiveBy. Key and resource
            ' names differ here, which matters when searching for where a caption is used.
            Case "InOrderNum".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.InOrderNumber
            Case "InOrderDate".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.EmplDateOn
            Case "GiveDate".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.GiveDate
            Case "GivenBy".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.GiveBy
            Case "RegistrationPlace".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.RegistrationPlace
            Case "StayPlace".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.StayPlace

            ' "AccountInBank" uses the header-specific HeaderAccountInBank resource.
            Case "AccountInBank".ToUpper
                GetFieldName = Core.Resources.HeaderAccountInBank
            ' This literal has no ToUpper call. It is already in capitals, so it compares against
            ' the upper-cased input the same way the other literals do.
            Case "FIO"
                GetFieldName = Core.Resources.FIO
            Case "InHand".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.WgInHand
            ' Several salary captions follow. "Cashier" uses Core.Resources.Cashier, while
            ' "CashierFIO" further down uses OptionCashierFIO, so the two keys label different
            ' things.
            Case "Cashier".ToUpper
                GetFieldName = Core.Resources.Cashier
            Case "CalculatedBy".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.WgCalculatedBy
            Case "CalculatedSalary".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.CalculatedSalary
            Case "PayableSalary".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.PayableSalary
            Case "Salary".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.Salary
            Case "Respons".ToUpper
                GetFieldName = Core.Resources.Respons
                'GE
                'Մատ.կարարի տեղեկատու 
            Case "MTListWithSalePrice".ToUpper 'E U V W
                ' Again + binds tighter than &, so "(" + sale price and "/" + sum are formed
                ' first, and the whole string is still a plain concatenation. Both inner captions
                ' are lower-cased. With "List", "Sale price" and "Sum" the header reads "List(sale
                ' price/sum)".
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.MTLIST & "(" + Core.Resources.MTTAccSalePrice.ToLower() & "/" + Core.Resources.Summa.ToLower() & ")"
            Case "SalePrice".ToUpper 'E U V W
                GetFieldName = Core.Resources.MTTAccSalePrice
            Case "SaleSum".ToUpper 'E U V W
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.MatRepSaleTotalSum
            Case "SummaVAT".ToUpper 'E U V W
                GetFieldName = Core.Resources.SummaVAT
            Case "VATPercent".ToUpper 'E U V W
                GetFieldName = Core.Resources.VATPercent

                'GE
                'Հարկային հաշիվ-ապրանքագիր
                'Հաշիվ-ապրանքագիր դուրս գրելու հայտ
            Case "TaxCode1".ToUpper
                ' The numbered tax-code keys append an underscore and the number to
                ' OptionsTaxCode, for example "TaxCode3" gives OptionsTaxCode followed by "_3".
                ' Because matching uses the whole string, "TaxCode1" never matches "TaxCode10".
                ' Numbers 9 to 11 are handled further down.
                GetFieldName = Resources.OptionsTaxCode & "_1"
            Case "TaxCode2".ToUpper
                GetFieldName = Resources.OptionsTaxCode & "_2"
            Case "TaxCode3".ToUpper
                GetFieldName = Resources.OptionsTaxCode & "_3"
            Case "TaxCode4".ToUpper
                GetFieldName = Resources.OptionsTaxCode & "_4"
            Case "TaxCode5".ToUpper
                GetFieldName = Resources.OptionsTaxCode & "_5"
            Case "TaxCode6".ToUpper
                GetFieldName = Resources.OptionsTaxCode & "_6"
            Case "TaxCode7".ToUpper
                GetFieldName = Resources.OptionsTaxCode & "_7"
            Case "TaxCode8".ToUpper
                GetFieldName = Resources.OptionsTaxCode & "_8"
            Case "TaxCodeSeparated".ToUpper
                GetFieldName = Core.Resources.TaxCodeSeparated
            ' The tax invoice number caption comes from the business-objects class, while the
            ' series and submission date captions come from Core.
            Case "TaxInvoiceNumber".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.TaxInvoiceNumber
            Case "TaxInvoiceSeries".ToUpper
                GetFieldName = Core.Resources.TaxInvoiceSeries
            Case "SubmissionDate".ToUpper
                GetFieldName = Core.Resources.SubmissionDate
            ' "SuppDate" is the one key here that takes Resources.DeliveryDate.
            Case "SuppDate".ToUpper
                GetFieldName = Resources.DeliveryDate '"Delivery date"

            ' "Day" takes the wage-list entry-day caption, not a general date caption.
            Case "Day".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.WgListEntryDay
            Case "BusinessAddresses".ToUpper
                GetFieldName = Core.Resources.BusinessAddresses
            ' The VAT totals wrap a second resource in parentheses after TotalSum, with no space
            ' before the bracket. The currency versions add ") " and the lower-cased WithCurr
            ' text. For example, with "Total", "VAT" and "In currency", "TotalCurVATSumm" becomes
            ' "Total(VAT) in currency".
            Case "TotalVATSumm".ToUpper
                GetFieldName = Core.Resources.TotalSum & "(" & Core.Resources.OptionsVAT & ")"
            Case "TotalSumWithVAT".ToUpper
                GetFieldName = Core.Resources.TotalSum & "(" & Core.Resources.CostWithVAT & ")"
            Case "TotalCurVATSumm".ToUpper
                GetFieldName = Core.Resources.TotalSum & "(" & Core.Resources.OptionsVAT & ") " & QuataVik.Accountant.BusinessObjects.Resources.Resources.WithCurr.ToLower()
            Case "TotalCurSumWithVAT".ToUpper
                GetFieldName = Core.Resources.TotalSum & "(" & Core.Resources.CostWithVAT & ") " & QuataVik.Accountant.BusinessObjects.Resources.Resources.WithCurr.ToLower()

            ' These are the row-level counterparts of the VAT totals above. They are built the
            ' same way, but on Summa instead of TotalSum.
            Case "SumVAT".ToUpper 'E U V W
                GetFieldName = Core.Resources.Summa & "(" & Core.Resources.OptionsVAT & ")"
            Case "SumWithVAT".ToUpper 'E U V W
                GetFieldName = Core.Resources.Summa & "(" & Core.Resources.CostWithVAT & ")"
            Case "RowCount".ToUpper
                GetFieldName = Core.Resources.RowCount
            ' The old, difference and new sum captions, plus the price difference, come from the
            ' business-objects class.
            Case "OldSum".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.OldSum
            Case "DiffSum".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.DiffSum
            Case "DiffPrice".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.DiffPrice
            Case "NewSum".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.NewSum
            Case "TotalExciseSumm".ToUpper
                GetFieldName = Core.Resources.ExciseSumm
            ' From here many captions come from QuataVik.Core.GE.Resources. The key
            ' "DocDateMonthInVords" is matched exactly as spelled, so "DocDateMonthInWords" would
            ' not reach it.
            Case "DocDateDay".ToUpper
                GetFieldName = QuataVik.Core.GE.Resources.DocdateDay
            Case "DocDateMonthInVords".ToUpper
                GetFieldName = QuataVik.Core.GE.Resources.DocdateMonth
            Case "DocDateYear".ToUpper
                GetFieldName = QuataVik.Core.GE.Resources.DocdateYear
            Case "WaybillNumber".ToUpper
                GetFieldName = QuataVik.Core.GE.Resources.WayBillN
            Case "InvoiceNumber".ToUpper
                GetFieldName = QuataVik.Core.GE.Resources.InvoiceN
            Case "ShippingType".ToUpper
                GetFieldName = QuataVik.Core.GE.Resources.ShippingType
            ' The shipping start and end addresses, start date, time and the date's day, month and
            ' year parts each map one to one onto GE resources.
            Case "StartAddress".ToUpper
                GetFieldName = QuataVik.Core.GE.Resources.ShippingAddressStart
            Case "ShippingStartDate".ToUpper
                GetFieldName = QuataVik.Core.GE.Resources.ShippingStartDate
            Case "ShippingStartTime".ToUpper
                GetFieldName = QuataVik.Core.GE.Resources.ShippingStartTime
            Case "ShippingStartDateDay".ToUpper
                GetFieldName = QuataVik.Core.GE.Resources.ShippingStartDay
            Case "ShippingStartDateMonthInWords".ToUpper
                GetFieldName = QuataVik.Core.GE.Resources.ShippingStartMonth
            Case "ShippingStartDateYear".ToUpper
                GetFieldName = QuataVik.Core.GE.Resources.ShippingStartYear
            Case "EndAddress".ToUpper
                GetFieldName = QuataVik.Core.GE.Resources.ShippingAddressEnd
            ' Transport, vehicle, driver and trailer keys map to GE resources. "DriverName" maps
            ' to DriverPerson.
            Case "TransportType".ToUpper
                GetFieldName = QuataVik.Core.GE.Resources.TransportType
            Case "CarNumber".ToUpper
                GetFieldName = QuataVik.Core.GE.Resources.CarNumber
            Case "DriverID".ToUpper
                GetFieldName = QuataVik.Core.GE.Resources.DriverID
            Case "DriverName".ToUpper
                GetFieldName = QuataVik.Core.GE.Resources.DriverPerson
            Case "Trailer".ToUpper
                GetFieldName = QuataVik.Core.GE.Resources.ShippingTrailer
            ' The shipping cost type and amount, and the submitting and receiving persons, take GE
            ' resources. "SubmitPerson" maps to SubmittPerson as spelled.
            Case "ShippingCostType".ToUpper
                GetFieldName = QuataVik.Core.GE.Resources.ShippingCostsType
            Case "ShippingCostAmount".ToUpper
                GetFieldName = QuataVik.Core.GE.Resources.ShippingCostsSumm
            Case "SubmitPerson".ToUpper
                GetFieldName = QuataVik.Core.GE.Resources.SubmittPerson
            Case "ReceiverPerson".ToUpper
                GetFieldName = QuataVik.Core.GE.Resources.ReceiverPerson
            ' These continue the numbered tax-code pattern begun above. "TaxCode10" gives
            ' OptionsTaxCode followed by "_10".
            Case "TaxCode9".ToUpper
                GetFieldName = Resources.OptionsTaxCode & "_9"
            Case "TaxCode10".ToUpper
                GetFieldName = Resources.OptionsTaxCode & "_10"
            Case "TaxCode11".ToUpper
                GetFieldName = Resources.OptionsTaxCode & "_11"
            ' "TaxPayerID" shows exactly the same caption as "TaxCode".
            Case "TaxPayerID".ToUpper
                GetFieldName = Resources.OptionsTaxCode
            ' String.Format joins Name and the tax-code caption with a slash, giving a header such
            ' as "Name/Tax code".
            Case "Name_TaxPayerID".ToUpper
                GetFieldName = String.Format("{0}/{1}", Resources.Name, Resources.OptionsTaxCode)
            Case "WayBillList".ToUpper
                GetFieldName = QuataVik.Core.GE.Resources.WayBillList
            Case "InvoiceID".ToUpper
                GetFieldName = QuataVik.Core.GE.Resources.InvoiceID
            Case "InvPrice".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.InvPrice
            Case "InvSumm".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.InvSumm
            ' "IsDefault" is shown with the Fixed caption, so the header does not echo the key.
            Case "IsDefault".ToUpper
                GetFieldName = Core.Resources.Fixed
            ' The plain "BankCode" key has its own Core resource, separate from the payer and
            ' receiver bank-code captions.
            Case "BankCode".ToUpper
                GetFieldName = Core.Resources.BankCode
            Case "SelfCost".ToUpper
                GetFieldName = Core.Resources.SelfCost
            Case "MatRepSum".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.MatRepSum
            ' The currency variants add a space and the lower-cased WithCurr text after Summa or
            ' Price. The VAT forms also insert the bracketed VAT or with-VAT text first, for
            ' example "Sum(VAT) in currency".
            Case "CurSum".ToUpper
                GetFieldName = Resources.Summa & " " & QuataVik.Accountant.BusinessObjects.Resources.Resources.WithCurr.ToLower()
            Case "CurPrice".ToUpper
                GetFieldName = Core.Resources.Price & " " & QuataVik.Accountant.BusinessObjects.Resources.Resources.WithCurr.ToLower()
            Case "CurSumVAT".ToUpper
                GetFieldName = Core.Resources.Summa & "(" & Core.Resources.OptionsVAT & ") " & QuataVik.Accountant.BusinessObjects.Resources.Resources.WithCurr.ToLower()
            Case "CurSumWithVAT".ToUpper
                GetFieldName = Core.Resources.Summa & "(" & Core.Resources.CostWithVAT & ") " & QuataVik.Accountant.BusinessObjects.Resources.Resources.WithCurr.ToLower()
            ' "Company" and "CompanyName" use different Core resources, as do "BusAddress"
            ' (BusinessAddress) and "BusinessAddresses".
            Case "Company".ToUpper
                GetFieldName = Core.Resources.Company
            Case "BusAddress".ToUpper
                GetFieldName = Core.Resources.BusinessAddress
            Case "CashierFIO".ToUpper
                GetFieldName = Core.Resources.OptionCashierFIO
            ' Because both sides are upper-cased, the camel-case literal "eMail" also matches
            ' inputs such as "Email" or "EMAIL".
            Case "eMail".ToUpper
                GetFieldName = Resources.Email
            ' "PhoneNumber" and "Phone" share one caption. "MobilePhone" has its own.
            Case "PhoneNumber".ToUpper, "Phone".ToUpper
                GetFieldName = Core.Resources.PhoneNumber
            Case "MobilePhone".ToUpper
                GetFieldName = Core.Resources.MobilePhone
            ' The period boundary keys map to Resources.DatePeriodBegin and DatePeriodEnd,
            ' separate from the "DatePeriod" caption above.
            Case "PeriodStartDate".ToUpper
                GetFieldName = Resources.DatePeriodBegin
            Case "PeriodEndDate".ToUpper
                GetFieldName = Resources.DatePeriodEnd
            Case "VarianceSumm".ToUpper
                GetFieldName = Core.Resources.VarianceQty
            Case "OurCalcList".ToUpper
                GetFieldName = Core.Resources.OurCalculations
            ' "AccList" and "MyAccList" share the ReconciliationAccounts caption. The partner
            ' version appends the Partner caption directly, with no space or separator, so
            ' "Accounts" and "Partner" would give "AccountsPartner".
            Case "AccList".ToUpper, "MyAccList".ToUpper
                GetFieldName = Core.Resources.ReconciliationAccounts
            Case "PartnerAcclist".ToUpper
                GetFieldName = Core.Resources.ReconciliationAccounts & Core.Resources.Partner
            ' "Account" shares Core.Resources.Account with the "SyntAcc" key above. "AccType"
            ' shows TypeWord, while "AccTypeCaption" was mapped to Name earlier.
            Case "Account".ToUpper
                GetFieldName = Core.Resources.Account
            Case "AccType".ToUpper
                GetFieldName = Resources.TypeWord
            Case "Group".ToUpper
                GetFieldName = Resources.Group
            Case "Description".ToUpper
                GetFieldName = Core.Resources.Specification
            Case "InitialSum".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.StartingSumm
            Case "InitialPrice".ToUpper
                GetFieldName = QuataVik.Accountant.BusinessObjects.Resources.Resources.InitialPrice
                'AnalyticGroup1Code  AnalyticGroup1Caption
            Case "AnalyticGroup1Code".ToUpper
                ' String.Format puts a space before the parenthesis, unlike the concatenated
                ' material-list captions. The inner Code or Name text is lower-cased. With
                ' "Analytic group 1" and "Code" the header is "Analytic group 1 (code)".
                GetFieldName = String.Format("{0} ({1})", QuataVik.Accountant.BusinessObjects.Resources.Resources.AnalyticGroup1, Resources.Code.ToLower)
            Case "AnalyticGroup1Caption".ToUpper
                GetFieldName = String.Format("{0} ({1})", QuataVik.Accountant.BusinessObjects.Resources.Resources.AnalyticGroup1, Resources.Name.ToLower)
            Case "AnalyticGroup2Code".ToUpper
                GetFieldName = String.Format("{0} ({1})", QuataVik.Accountant.BusinessObjects.Resources.Resources.AnalyticGroup2, Resources.Code.ToLower)
            Case "AnalyticGroup2Caption".ToUpper
                GetFieldName = String.Format("{0} ({1})", QuataVik.Accountant.BusinessObjects.Resources.Resources.AnalyticGroup2, Resources.Name.ToLower)

                'IncomeAnalyticGroup1Code  IncomeAnalyticGroup1Caption
            Case "IncomeAnalyticGroup1Code".ToUpper
                ' The income analytic keys follow the same Code and Caption pattern, built on the
                ' IncomeAnalytic1 and IncomeAnalytic2 resources instead of AnalyticGroup1 and
                ' AnalyticGroup2.
                GetFieldName = String.Format("{0} ({1})", QuataVik.Accountant.BusinessObjects.Resources.Resources.IncomeAnalytic1, Resources.Code.ToLower)
            Case "IncomeAnalyticGroup1Caption".ToUpper
                GetFieldName = String.Format("{0} ({1})", QuataVik.Accountant.BusinessObjects.Resources.Resources.IncomeAnalytic1, Resources.Name.ToLower)
            Case "IncomeAnalyticGroup2Code".ToUpper
                GetFieldName = String.Format("{0} ({1})", QuataVik.Accountant.BusinessObjects.Resources.Resources.IncomeAnalytic2, Resources.Code.ToLower)
            Case "IncomeAnalyticGroup2Caption".ToUpper
                GetFieldName = String.Format("{0} ({1})", QuataVik.Accountant.BusinessObjects.Resources.Resources.IncomeAnalytic2, Resources.Name.ToLower)

                'ExpenseAnalyticGroup1Code  ExpenseAnalyticGroup1Caption
            Case "ExpenseAnalyticGroup1Code".ToUpper
                ' The expense analytic keys repeat the pattern on ExpenseAnalytic1 and
                ' ExpenseAnalytic2. After the last Case, the function returns whatever the
                ' matching Case assigned, or the untouched input when nothing matched.
                GetFieldName = String.Format("{0} ({1})", QuataVik.Accountant.BusinessObjects.Resources.Resources.ExpenseAnalytic1, Resources.Code.ToLower)
            Case "ExpenseAnalyticGroup1Caption".ToUpper
                GetFieldName = String.Format("{0} ({1})", QuataVik.Accountant.BusinessObjects.Resources.Resources.ExpenseAnalytic1, Resources.Name.ToLower)
            Case "ExpenseAnalyticGroup2Code".ToUpper
                GetFieldName = String.Format("{0} ({1})", QuataVik.Accountant.BusinessObjects.Resources.Resources.ExpenseAnalytic2, Resources.Code.ToLower)
            Case "ExpenseAnalyticGroup2Caption".ToUpper
                GetFieldName = String.Format("{0} ({1})", QuataVik.Accountant.BusinessObjects.Resources.Resources.ExpenseAnalytic2, Resources.Name.ToLower)
        End Select
    End Function

End Module
