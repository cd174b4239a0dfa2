Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Core
Imports System.Collections.Generic
Imports System.ComponentModel
Imports QuataVik.Core.UI
Imports QuataVik.Core.MetaData

''' <summary>
''' Print adapter for one document type code. The same code selects both the designer binding
''' and the data list, so the two methods must agree on the print class for each code.
''' </summary>
Public Class DocPrint : Implements IDocumentPrint

    ''' <summary>
    ''' Stores the type code as given. No range check is made here; unknown codes are handled by
    ''' each method's fallback.
    ''' </summary>
    Public Sub New(PrintDocType As Byte)
        ' Assigns through the DocType property rather than a private field, so the code given here
        ' is what InitDesignerByDocumentType, InitByDocumentType and PrintAsInfo branch on until
        ' something writes the property again.
        Me.DocType = PrintDocType
    End Sub

    ''' <summary>
    ''' Wraps a report object in a one-item BindingList and sets RepType to the code
    ''' InitDesignerByDocumentType expects for that class. BalanceForm is tested first and maps
    ''' to 100; EmployeePrint maps to 140. If source is Nothing or any other class, RepType is
    ''' left unchanged and Nothing is returned.
    ''' </summary>
    Public Function InitByReportType(ByRef RepType As Byte, Optional source As Object = Nothing) As Object Implements IDocumentPrint.InitByReportType
        ' TryCast yields Nothing both for a Nothing source and for an object of another class, so
        ' this one test covers both cases; an object that passes it never reaches the
        ' EmployeePrint test below.
        If Not IsNothing(TryCast(source, BalanceForm)) Then
            ' The class has just been confirmed, so fin is not Nothing here and the list built
            ' next receives exactly one element.
            Dim fin = TryCast(source, BalanceForm)
            ' The list is typed to BalanceForm, the same type argument used by the designer
            ' binding that InitDesignerByDocumentType returns for code 100, so fields laid out
            ' against that binding resolve on this data.
            Dim l As New BindingList(Of BalanceForm)
            l.Add(fin)
            ' 100 must stay equal to the DocType = 100 test in InitDesignerByDocumentType, or
            ' the designer will not find the BalanceForm binding.
            RepType = 100
            ' RepType is written before the list is returned, so the caller receives both the data
            ' and the code to pass on when it asks for the matching designer binding.
            Return l
        ElseIf Not IsNothing(TryCast(source, EmployeePrint)) Then
            ' Reached only when source is not a BalanceForm; as in the first branch, passing the
            ' test guarantees that rev is not Nothing.
            Dim rev = TryCast(source, EmployeePrint)
            ' Typed to EmployeePrint so that it matches the DesignerBinding(Of
            ' BusinessObjects.EmployeePrint) that the designer method builds for code 140.
            Dim l As New BindingList(Of EmployeePrint)
            l.Add(rev)
            ' 140 must stay equal to the DocType = 140 test in InitDesignerByDocumentType.
            RepType = 140
            ' Returning here leaves the final Return Nothing for sources that matched neither
            ' class, and RepType keeps the value the caller passed in.
            Return l
        End If
        ' Reached when source is Nothing or neither BalanceForm nor EmployeePrint.
        Return Nothing
    End Function

    ''' <summary>
    ''' No calculated fields are supplied for any document type; callers receive Nothing, not an
    ''' empty list.
    ''' </summary>
    Public Function GetCalculatedFieldsInfo() As List(Of CalculatedFieldInfo) Implements IDocumentPrint.GetCalculatedFieldsInfo
        ' The result does not depend on DocType, so every instance gives the same answer. A
        ' consumer that loops over the list has to test for Nothing before it iterates.
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing for every source and code.
    ''' </summary>
    Public Function GetExtensionValue(source As Object, Code As String) As Object Implements IDocumentPrint.GetExtensionValue
        ' Neither source nor Code is read. A Nothing source and an empty Code give the same result
        ' as any real document and key.
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns a designer binding typed to the print class of DocType and sets DisplayName to
    ''' its title. DisplayName is assigned before the binding is built because the binding's
    ''' constructor receives it.
    ''' </summary>
    Public Function InitDesignerByDocumentType(ByRef DisplayName As String) As Object Implements Core.UI.IDocumentPrint.InitDesignerByDocumentType
        ' DocType is a Byte compared with DocumentType members; each Case matches on the
        ' numeric value of the member.
        Select Case DocType
            ' Select Case stops at the first matching Case. Each branch below assigns the title,
            ' builds the binding and returns, so no later Case is tested after a match.
            Case BusinessObjects.DocumentType.CashInDoc

                ' Titles are read from resource classes at call time, so DisplayName carries
                ' whatever text those resources return then. The two cash orders use
                ' Core.Resources, and other cases read BusinessObjects.Resources.Resources.
                DisplayName = Core.Resources.CashInputOrder
                ' The type argument of each binding here matches the BindingList element type
                ' used for the same document type in InitByDocumentType. Changing one without
                ' the other breaks the match between the designed template and the printed
                ' data.
                Dim id As New DesignerBinding(Of BusinessObjects.CashInPrint)(DisplayName)
                ' In each named case, DisplayName and the returned binding are set together on the
                ' same path. Only the unmatched-code branch at the end sets DisplayName without
                ' producing a binding.
                Return id
            ' CashOutDoc pairs with CashOutPrint, the same element type that the CashOutDoc case
            ' of InitByDocumentType puts into its BindingList.
            Case BusinessObjects.DocumentType.CashOutDoc

                DisplayName = Core.Resources.CashOutputOrder
                Dim id As New DesignerBinding(Of BusinessObjects.CashOutPrint)(DisplayName)
                Return id
            ' Memorial orders bind to MemOrdPrint. Their caption in InitByDocumentType shows
            ' SumNCC, not the SummAMD used by the cash and payment orders.
            Case BusinessObjects.DocumentType.MemOrderDoc
                DisplayName = BusinessObjects.Resources.Resources.MemorialOrder
                Dim id As New DesignerBinding(Of BusinessObjects.MemOrdPrint)(DisplayName)
                Return id
            ' Payment orders bind to PayOrdPrint and take their title from
            ' Core.Resources.PaymentOrder. In InitByDocumentType their caption amount is SummAMD,
            ' as for both cash orders.
            Case BusinessObjects.DocumentType.PayOrdDoc
                DisplayName = Core.Resources.PaymentOrder
                Dim id As New DesignerBinding(Of BusinessObjects.PayOrdPrint)(DisplayName)
                Return id
            ' Complectation binds to MTComplectationPrint. The data case for the same code builds
            ' its caption from Summ.
            Case BusinessObjects.DocumentType.MTComplectationDoc
                DisplayName = BusinessObjects.Resources.Resources.DocMTComplectation
                Dim id As New DesignerBinding(Of BusinessObjects.MTComplectationPrint)(DisplayName)
                Return id
            ' The binding type is MTDecomplectationPrint as written, and the data case for
            ' MTDeComplectationDoc uses that same class for its list. Renaming either one means
            ' changing both methods.
            Case BusinessObjects.DocumentType.MTDeComplectationDoc
                DisplayName = BusinessObjects.Resources.Resources.DocMTDeComplectation
                Dim id As New DesignerBinding(Of BusinessObjects.MTDecomplectationPrint)(DisplayName)
                Return id
            ' The expense title comes from Core.Resources.DocMTExpense, while the neighbouring
            ' material cases read BusinessObjects.Resources.Resources. Moving a title to the other
            ' resource set means editing this Case.
            Case BusinessObjects.DocumentType.MTExpenseDoc
                DisplayName = Core.Resources.DocMTExpense
                Dim id As New DesignerBinding(Of BusinessObjects.MTExpensePrint)(DisplayName)
                Return id
            ' Material stock taking binds to MTStockTakingPrint, which is a different class from
            ' FAStockTakingPrint used further down for FAStockTakingDoc.
            Case BusinessObjects.DocumentType.MTStockTakingDoc
                DisplayName = BusinessObjects.Resources.Resources.DocMTStockTaking
                Dim id As New DesignerBinding(Of BusinessObjects.MTStockTakingPrint)(DisplayName)
                Return id
            ' Reconciliation binds to ReconciliationPrint. Its data caption shows VarianceSumm
            ' instead of a plain total.
            Case BusinessObjects.DocumentType.ReconciliationDoc
                DisplayName = Core.Resources.ReconciliationStatement
                Dim id As New DesignerBinding(Of BusinessObjects.ReconciliationPrint)(DisplayName)
                Return id
            ' Income binds to MTIncomeGEPrint, and its caption amount in InitByDocumentType is
            ' TotalSumm.
            Case BusinessObjects.DocumentType.MTIncomeDoc
                DisplayName = Core.Resources.DocMTIncome
                Dim id As New DesignerBinding(Of BusinessObjects.MTIncomeGEPrint)(DisplayName)
                Return id
            ' Moves bind to MTMoveGEPrint. The print class name and the title resource DocMTMove
            ' are used exactly as written in both methods.
            Case BusinessObjects.DocumentType.MTMoveDoc
                DisplayName = BusinessObjects.Resources.Resources.DocMTMove
                Dim id As New DesignerBinding(Of BusinessObjects.MTMoveGEPrint)(DisplayName)
                Return id
            ' The title for MTInvoiceDoc is read from the MatOperRealization resource, while the
            ' binding class is MTInvoiceGEPrint. Its data caption shows Summ.
            Case BusinessObjects.DocumentType.MTInvoiceDoc
                DisplayName = BusinessObjects.Resources.Resources.MatOperRealization
                Dim id As New DesignerBinding(Of BusinessObjects.MTInvoiceGEPrint)(DisplayName)
                Return id
            ' Invoice binds to MTInvoiceUnitGEPrint, while MatOperRealization above binds to
            ' MTInvoiceGEPrint. The two cases do not share a print class.
            Case BusinessObjects.DocumentType.MTInvoiceUnitGEDoc
                DisplayName = Core.Resources.Invoice
                Dim id As New DesignerBinding(Of BusinessObjects.MTInvoiceUnitGEPrint)(DisplayName)
                Return id
            ' Returns from customers bind to MTReturnFromCustomerGEPrint, and returns to suppliers
            ' below bind to MTReturnToSupplierPrint. The two return types share no print class.
            Case BusinessObjects.DocumentType.MTReturnFromCustomerDoc
                DisplayName = BusinessObjects.Resources.Resources.DocMTReturnFromCustomer
                Dim id As New DesignerBinding(Of BusinessObjects.MTReturnFromCustomerGEPrint)(DisplayName)
                Return id
            Case BusinessObjects.DocumentType.MTReturnToSupplierDoc
                DisplayName = BusinessObjects.Resources.Resources.DocMTReturnToSupplier
                Dim id As New DesignerBinding(Of BusinessObjects.MTReturnToSupplierPrint)(DisplayName)
                Return id
            ' InvoiceForPayDoc binds to InvoiceForPayPrint with a title from
            ' Core.Resources.InvoiceForPay. Its data caption uses Summ.
            Case BusinessObjects.DocumentType.InvoiceForPayDoc
                DisplayName = Core.Resources.InvoiceForPay
                Dim id As New DesignerBinding(Of BusinessObjects.InvoiceForPayPrint)(DisplayName)
                Return id
            ' Retail invoices bind to MTInvoiceRetailPrint. This is a third invoice print class,
            ' separate from MTInvoiceGEPrint and MTInvoiceUnitGEPrint.
            Case BusinessObjects.DocumentType.MTInvoiceRetailDoc
                DisplayName = Core.Resources.DocInvoiceRetail
                Dim id As New DesignerBinding(Of BusinessObjects.MTInvoiceRetailPrint)(DisplayName)
                Return id
            ' The four QW cases each bind to their own print class. Exploit shows Summ in its
            ' caption, and income, move and off show TotalSumm.
            Case BusinessObjects.DocumentType.QWExploitDoc
                DisplayName = BusinessObjects.Resources.Resources.DocQWExploit
                Dim id As New DesignerBinding(Of BusinessObjects.QWExploitPrint)(DisplayName)
                Return id
            ' The resource member DOcQWIncome is used exactly as written. Changing its case here
            ' without the same change in the resource class would stop it resolving.
            Case BusinessObjects.DocumentType.QWIncomeDoc
                DisplayName = BusinessObjects.Resources.Resources.DOcQWIncome
                Dim id As New DesignerBinding(Of BusinessObjects.QWIncomePrint)(DisplayName)
                Return id
            Case BusinessObjects.DocumentType.QWMoveDoc
                DisplayName = BusinessObjects.Resources.Resources.DocQWMove
                Dim id As New DesignerBinding(Of BusinessObjects.QWMovePrint)(DisplayName)
                Return id
            Case BusinessObjects.DocumentType.QWOffDoc
                DisplayName = BusinessObjects.Resources.Resources.DocQWOff
                Dim id As New DesignerBinding(Of BusinessObjects.QWOffPrint)(DisplayName)
                Return id
            ' Overhead expenses bind to MTOverheadExpPrint. Their data caption carries only date
            ' and number, with no amount.
            Case BusinessObjects.DocumentType.MTOverheadExpDoc
                DisplayName = Core.Resources.DocMTOverheadExpenses
                Dim id As New DesignerBinding(Of BusinessObjects.MTOverheadExpPrint)(DisplayName)
                Return id
            ' Material revaluation takes its title from DocMTRevalShort and binds to
            ' MTRevaluationPrint. Its caption also carries no amount.
            Case BusinessObjects.DocumentType.MTRevaluationDoc
                DisplayName = BusinessObjects.Resources.Resources.DocMTRevalShort
                Dim id As New DesignerBinding(Of BusinessObjects.MTRevaluationPrint)(DisplayName)
                Return id
            ' Received services take their title from Core.Resources.BoughtServices. The data case
            ' shows SumNCC for this code.
            Case BusinessObjects.DocumentType.ReceivedServiceDoc
                DisplayName = Core.Resources.BoughtServices
                Dim id As New DesignerBinding(Of BusinessObjects.ReceivedServicePrint)(DisplayName)
                Return id
            ' The three revaluation types (account, partner, account part group) and currency
            ' conversion each bind to their own print class. Each of them shows SumNCC as its
            ' caption amount.
            Case BusinessObjects.DocumentType.SyntAccRevaluationDoc
                DisplayName = BusinessObjects.Resources.Resources.AccRevaluation
                Dim id As New DesignerBinding(Of BusinessObjects.SyntAccRevaluationPrint)(DisplayName)
                Return id
            Case BusinessObjects.DocumentType.PartnerRevaluationDoc
                DisplayName = BusinessObjects.Resources.Resources.PartnerRevaluation
                Dim id As New DesignerBinding(Of BusinessObjects.PartnerRevaluationPrint)(DisplayName)
                Return id
            Case BusinessObjects.DocumentType.SyntAccPartGroupRevaluationDoc
                DisplayName = BusinessObjects.Resources.Resources.AccGroupRevaluation
                Dim id As New DesignerBinding(Of BusinessObjects.SyntAccPartGroupRevaluationPrint)(DisplayName)
                Return id
            Case BusinessObjects.DocumentType.CurrencyConversionDoc
                DisplayName = BusinessObjects.Resources.Resources.Conversion
                Dim id As New DesignerBinding(Of BusinessObjects.CurrencyConversionPrint)(DisplayName)
                Return id
            ' Fixed-asset stock taking binds to FAStockTakingPrint. In the data method its caption
            ' has no amount, like every FA case.
            Case BusinessObjects.DocumentType.FAStockTakingDoc
                DisplayName = BusinessObjects.Resources.Resources.FAStockTaking
                Dim id As New DesignerBinding(Of BusinessObjects.FAStockTakingPrint)(DisplayName)
                Return id
            ' FAMOVOp, FAIM, FATMPOp, FARIOOp and FAOFFOp all bind to FAMovePrint and differ
            ' only in DisplayName. InitByDocumentType groups the same five under one Case.
            Case BusinessObjects.DocumentType.FAMOV_MovementDoc
                DisplayName = BusinessObjects.Resources.Resources.FAMOVOp
                Dim id As New DesignerBinding(Of BusinessObjects.FAMovePrint)(DisplayName)
                Return id
            ' FAIM takes its display name from the FAPIO resource, not one named after FAIM.
            ' Like the other FA move operations it binds to FAMovePrint.
            Case BusinessObjects.DocumentType.FAPIO_PuttingIntoOperationDoc
                DisplayName = BusinessObjects.Resources.Resources.FAPIO
                Dim id As New DesignerBinding(Of BusinessObjects.FAMovePrint)(DisplayName)
                Return id
            ' Temporary demounting, return to operation and write-off reuse FAMovePrint, so the
            ' five FAMovePrint cases differ only in their DisplayName text.
            Case BusinessObjects.DocumentType.FATMP_TemporaryDemountingDoc
                DisplayName = BusinessObjects.Resources.Resources.FATMPOp
                Dim id As New DesignerBinding(Of BusinessObjects.FAMovePrint)(DisplayName)
                Return id
            Case BusinessObjects.DocumentType.FARIO_ReturnInOperationDoc
                DisplayName = BusinessObjects.Resources.Resources.FARIOOp
                Dim id As New DesignerBinding(Of BusinessObjects.FAMovePrint)(DisplayName)
                Return id
            Case BusinessObjects.DocumentType.FAOFF_WriteOffDoc
                DisplayName = BusinessObjects.Resources.Resources.FAOFFOp
                Dim id As New DesignerBinding(Of BusinessObjects.FAMovePrint)(DisplayName)
                Return id
            ' FAPUROp and FAPPPOp both bind to FAPPPPrint, matching their shared Case in
            ' InitByDocumentType.
            Case BusinessObjects.DocumentType.FAPUR_PurchaseDoc
                DisplayName = BusinessObjects.Resources.Resources.FAPUROp
                Dim id As New DesignerBinding(Of BusinessObjects.FAPPPPrint)(DisplayName)
                Return id
            Case BusinessObjects.DocumentType.FAPPP_PurchasePuttingDoc
                DisplayName = BusinessObjects.Resources.Resources.FAPPPOp
                Dim id As New DesignerBinding(Of BusinessObjects.FAPPPPrint)(DisplayName)
                Return id
            ' FARECOp and FAPRTOp both bind to FARECPrint, matching their shared Case in
            ' InitByDocumentType.
            Case BusinessObjects.DocumentType.FAREC_ReconstructionDoc
                DisplayName = BusinessObjects.Resources.Resources.FARECOp
                Dim id As New DesignerBinding(Of BusinessObjects.FARECPrint)(DisplayName)
                Return id
            Case BusinessObjects.DocumentType.FAPRT_PartialLiquidationDoc
                DisplayName = BusinessObjects.Resources.Resources.FAPRTOp
                Dim id As New DesignerBinding(Of BusinessObjects.FARECPrint)(DisplayName)
                Return id
            ' Each of the four WG cases binds to its own print class, and none of them shares a
            ' class with another case.
            Case BusinessObjects.DocumentType.WG_SocBenefitCalcDoc
                DisplayName = BusinessObjects.Resources.Resources.WgOperInsBenefitCalc
                Dim id As New DesignerBinding(Of BusinessObjects.BenefitCalcPrint)(DisplayName)
                Return id
            Case BusinessObjects.DocumentType.WG_PaymentDoc
                DisplayName = BusinessObjects.Resources.Resources.WgOperPayments
                Dim id As New DesignerBinding(Of BusinessObjects.PaymentsPrint)(DisplayName)
                Return id
            Case BusinessObjects.DocumentType.WG_PaymentsFromAccDoc
                DisplayName = BusinessObjects.Resources.Resources.WgOperPaymentsFromAcc
                Dim id As New DesignerBinding(Of BusinessObjects.WG_PaymentsFromAccountPrint)(DisplayName)
                Return id
            Case BusinessObjects.DocumentType.WG_AutoFeeHoldDoc
                DisplayName = BusinessObjects.Resources.Resources.WgOperAutoFees
                Dim id As New DesignerBinding(Of BusinessObjects.WG_AutoFeeHoldPrint)(DisplayName)
                Return id
            ' The three HR orders (in, transfer, off) bind to separate print classes.
            ' InitByDocumentType handles them under its HR region with captions that carry no
            ' amount.
            Case BusinessObjects.DocumentType.HR_InOrderDoc
                DisplayName = BusinessObjects.Resources.Resources.HRInOrder
                Dim id As New DesignerBinding(Of BusinessObjects.HR_InOrderPrint)(DisplayName)
                Return id
            Case BusinessObjects.DocumentType.HR_TransferOrderDoc
                DisplayName = BusinessObjects.Resources.Resources.HRTransferOrder
                Dim id As New DesignerBinding(Of BusinessObjects.HR_TransferOrderPrint)(DisplayName)
                Return id
            Case BusinessObjects.DocumentType.HR_OffOrderDoc
                DisplayName = BusinessObjects.Resources.Resources.HROffOrder
                Dim id As New DesignerBinding(Of BusinessObjects.HR_OffOrderPrint)(DisplayName)
                Return id

            ' Codes 100 and 140 match none of the cases above. They are the values
            ' InitByReportType writes into RepType for BalanceForm and EmployeePrint, so a
            ' DocPrint built with those codes still gets a designer binding here.
            Case Else
                ' DocType is tested here as a plain number against the two codes written by
                ' InitByReportType. For example, DocType 100 leads to the BalanceForm binding.
                If DocType = 100 Then '----BalanceForm
                    DisplayName = BusinessObjects.Resources.Resources.FinacialReport1
                    ' The type argument BalanceForm must match the BindingList(Of BalanceForm)
                    ' that InitByReportType returns for the same code; otherwise the designed
                    ' fields would not line up with the data.
                    Dim id As New DesignerBinding(Of BalanceForm)(DisplayName)
                    Return id
                ElseIf DocType = 140 Then '-------EmployeePrint
                    DisplayName = BusinessObjects.Resources.Resources.EmplPersonalPaper
                    ' For code 140 the binding is EmployeePrint, which matches the BindingList(Of
                    ' EmployeePrint) built in InitByReportType.
                    Dim id As New DesignerBinding(Of BusinessObjects.EmployeePrint)(DisplayName)
                    Return id
                Else
                    ' Any other unmatched code gets its number as the display name, e.g.
                    ' DocType 37 gives "37". The method then falls through and returns
                    ' Nothing.
                    DisplayName = CStr(DocType)
                End If

        End Select
        ' Reached only through the unmatched-code branch; every named case returns earlier.
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds the caption text and, through ByRef DataSource, the single-item list the report
    ''' prints from. For every type handled below, DataSource is replaced by a new BindingList
    ''' even when source is Nothing or of another class. In that case the list is empty and the
    ''' caption is "". For a type with no Case, DataSource keeps whatever the caller passed in,
    ''' and the result is "".
    ''' </summary>
    Public Function InitByDocumentType(Optional ByVal source As Object = Nothing, Optional ByRef DataSource As Object = Nothing) As String Implements IDocumentPrint.InitByDocumentType
        ' Because text starts as "" and not Nothing, every path that never assigns it returns an
        ' empty string.
        Dim text As String = ""
        ' The Byte is converted to the enum so the cases compare against named values. A code
        ' with no matching name, such as 100 or 140, falls through every Case.
        Dim DType = CType(DocType, BusinessObjects.DocumentType)
        ' Every named case in InitDesignerByDocumentType has a Case here with the same print class
        ' as its list element type. Codes 100 and 140 have no Case here, so their data comes from
        ' InitByReportType.
        Select Case DType
            ' Trace for a CashInPrint with DocDate set: the result is DocDate.ToString, a space,
            ' DocNum.LeftAlign(13), a space and SummAMD.CurrencyFormat. Without a date, the first
            ' two parts are missing.
            Case BusinessObjects.DocumentType.CashInDoc
                ' A new list is created on each call, so a list handed to an earlier caller is
                ' never reused or changed by a later call.
                Dim l As New BindingList(Of BusinessObjects.CashInPrint)
                ' A source of any class other than CashInPrint skips this block: nothing is
                ' added and the caption stays "".
                If Not IsNothing(source) AndAlso Not IsNothing(TryCast(source, BusinessObjects.CashInPrint)) Then
                    ' The TryCast test has just confirmed the class, so this CType conversion
                    ' cannot throw.
                    Dim doc As BusinessObjects.CashInPrint = CType(source, BusinessObjects.CashInPrint)
                    ' On this path the list ends up with exactly one element, the source object
                    ' itself.
                    l.Add(doc)
                    ' Caption layout: DocNum through LeftAlign(13), one space, then the amount
                    ' through CurrencyFormat. Cash input, cash output and payment orders show
                    ' SummAMD. Other types show SumNCC, Summ, TotalSumm or a type-specific
                    ' total.
                    text = doc.DocNum.LeftAlign(13) & " " & doc.SummAMD.CurrencyFormat
                    ' The date and a separating space are prefixed only when DocDate is
                    ' present. Without a date the caption starts with the number.
                    If Not doc.DocDate Is Nothing Then
                        ' The date is prepended after the number and amount are joined, which
                        ' gives the final order date, number, amount. Swapping the two steps would
                        ' put the date after the amount.
                        text = doc.DocDate.ToString & " " & text
                    End If
                End If
                ' Assigned after the If, so the caller always gets this list for this type,
                ' empty or with one item.
                DataSource = l
            ' Memorial orders follow the same pattern. The list is assigned to DataSource whether
            ' or not the source matched.
            Case BusinessObjects.DocumentType.MemOrderDoc
                Dim l As New BindingList(Of BusinessObjects.MemOrdPrint)
                If Not IsNothing(source) AndAlso Not IsNothing(TryCast(source, BusinessObjects.MemOrdPrint)) Then
                    Dim doc As BusinessObjects.MemOrdPrint = CType(source, BusinessObjects.MemOrdPrint)
                    l.Add(doc)
                    ' Memorial orders show SumNCC rather than SummAMD.
                    text = doc.DocNum.LeftAlign(13) & " " & doc.SumNCC.CurrencyFormat
                    If Not doc.DocDate Is Nothing Then
                        text = doc.DocDate.ToString & " " & text
                    End If
                End If
                DataSource = l
            ' Payment orders use the same caption layout as the cash input order, including the
            ' SummAMD amount.
            Case BusinessObjects.DocumentType.PayOrdDoc
                Dim l As New BindingList(Of BusinessObjects.PayOrdPrint)
                If Not IsNothing(source) AndAlso Not IsNothing(TryCast(source, BusinessObjects.PayOrdPrint)) Then
                    Dim doc As BusinessObjects.PayOrdPrint = CType(source, BusinessObjects.PayOrdPrint)
                    l.Add(doc)
                    ' SummAMD goes through CurrencyFormat in the same way as in the cash order
                    ' cases, so these three captions are laid out alike.
                    text = doc.DocNum.LeftAlign(13) & " " & doc.SummAMD.CurrencyFormat
                    If Not doc.DocDate Is Nothing Then
                        text = doc.DocDate.ToString & " " & text
                    End If
                End If
                DataSource = l

            ' CashOutDoc appears here after PayOrdDoc, while in the designer method it follows
            ' CashInDoc. The order has no effect because each enum value matches only one Case.
            Case BusinessObjects.DocumentType.CashOutDoc
                Dim l As New BindingList(Of BusinessObjects.CashOutPrint)
                If Not IsNothing(source) AndAlso Not IsNothing(TryCast(source, BusinessObjects.CashOutPrint)) Then
                    Dim doc As BusinessObjects.CashOutPrint = CType(source, BusinessObjects.CashOutPrint)
                    l.Add(doc)
                    text = doc.DocNum.LeftAlign(13) & " " & doc.SummAMD.CurrencyFormat
                    If Not doc.DocDate Is Nothing Then
                        text = doc.DocDate.ToString & " " & text
                    End If
                End If
                DataSource = l
            ' Complectation, decomplectation and expense documents all take Summ as their caption
            ' amount.
            Case BusinessObjects.DocumentType.MTComplectationDoc
                Dim l As New BindingList(Of BusinessObjects.MTComplectationPrint)
                If Not IsNothing(source) AndAlso Not IsNothing(TryCast(source, BusinessObjects.MTComplectationPrint)) Then
                    Dim doc As BusinessObjects.MTComplectationPrint = CType(source, BusinessObjects.MTComplectationPrint)
                    l.Add(doc)
                    text = doc.DocNum.LeftAlign(13) & " " & doc.Summ.CurrencyFormat
                    If Not doc.DocDate Is Nothing Then
                        text = doc.DocDate.ToString & " " & text
                    End If
                End If
                DataSource = l
            ' The TryCast target MTDecomplectationPrint is the same class as the list element
            ' type, so only that class is accepted as the source.
            Case BusinessObjects.DocumentType.MTDeComplectationDoc
                Dim l As New BindingList(Of BusinessObjects.MTDecomplectationPrint)
                If Not IsNothing(source) AndAlso Not IsNothing(TryCast(source, BusinessObjects.MTDecomplectationPrint)) Then
                    Dim doc As BusinessObjects.MTDecomplectationPrint = CType(source, BusinessObjects.MTDecomplectationPrint)
                    l.Add(doc)
                    text = doc.DocNum.LeftAlign(13) & " " & doc.Summ.CurrencyFormat
                    If Not doc.DocDate Is Nothing Then
                        text = doc.DocDate.ToString & " " & text
                    End If
                End If
                DataSource = l
            ' A source of a related but different material class fails the cast; the list stays
            ' empty and the caption stays "".
            Case BusinessObjects.DocumentType.MTExpenseDoc
                Dim l As New BindingList(Of BusinessObjects.MTExpensePrint)
                If Not IsNothing(source) AndAlso Not IsNothing(TryCast(source, BusinessObjects.MTExpensePrint)) Then
                    Dim doc As BusinessObjects.MTExpensePrint = CType(source, BusinessObjects.MTExpensePrint)
                    l.Add(doc)
                    text = doc.DocNum.LeftAlign(13) & " " & doc.Summ.CurrencyFormat
                    If Not doc.DocDate Is Nothing Then
                        text = doc.DocDate.ToString & " " & text
                    End If
                End If
                DataSource = l

            Case BusinessObjects.DocumentType.MTStockTakingDoc
                Dim l As New BindingList(Of BusinessObjects.MTStockTakingPrint)
                If Not IsNothing(source) AndAlso Not IsNothing(TryCast(source, BusinessObjects.MTStockTakingPrint)) Then
                    Dim doc As BusinessObjects.MTStockTakingPrint = CType(source, BusinessObjects.MTStockTakingPrint)
                    l.Add(doc)
                    ' Stock taking shows TotalAccValue as its amount.
                    text = doc.DocNum.LeftAlign(13) & " " & doc.TotalAccValue.CurrencyFormat
                    If Not doc.DocDate Is Nothing Then
                        text = doc.DocDate.ToString & " " & text
                    End If
                End If
                DataSource = l
            Case BusinessObjects.DocumentType.ReconciliationDoc
                Dim l As New BindingList(Of BusinessObjects.ReconciliationPrint)
                If Not IsNothing(source) AndAlso Not IsNothing(TryCast(source, BusinessObjects.ReconciliationPrint)) Then
                    Dim doc As BusinessObjects.ReconciliationPrint = CType(source, BusinessObjects.ReconciliationPrint)
                    l.Add(doc)
                    ' A reconciliation shows VarianceSumm as its amount.
                    text = doc.DocNum.LeftAlign(13) & " " & doc.VarianceSumm.CurrencyFormat
                    If Not doc.DocDate Is Nothing Then
                        text = doc.DocDate.ToString & " " & text
                    End If
                End If
                DataSource = l
            ' Income shows TotalSumm, unlike the invoice and return cases below, which show Summ.
            Case BusinessObjects.DocumentType.MTIncomeDoc
                Dim l As New BindingList(Of BusinessObjects.MTIncomeGEPrint)
                If Not IsNothing(source) AndAlso Not IsNothing(TryCast(source, BusinessObjects.MTIncomeGEPrint)) Then
                    Dim doc As BusinessObjects.MTIncomeGEPrint = CType(source, BusinessObjects.MTIncomeGEPrint)
                    l.Add(doc)
                    text = doc.DocNum.LeftAlign(13) & " " & doc.TotalSumm.CurrencyFormat
                    If Not doc.DocDate Is Nothing Then
                        text = doc.DocDate.ToString & " " & text
                    End If
                End If
                DataSource = l
            Case BusinessObjects.DocumentType.MTMoveDoc
                Dim l As New BindingList(Of BusinessObjects.MTMoveGEPrint)
                If Not IsNothing(source) AndAlso Not IsNothing(TryCast(source, BusinessObjects.MTMoveGEPrint)) Then
                    Dim doc As BusinessObjects.MTMoveGEPrint = CType(source, BusinessObjects.MTMoveGEPrint)
                    l.Add(doc)
                    ' A move shows WayBillSumm as its amount.
                    text = doc.DocNum.LeftAlign(13) & " " & doc.WayBillSumm.CurrencyFormat
                    If Not doc.DocDate Is Nothing Then
                        text = doc.DocDate.ToString & " " & text
                    End If
                End If
                DataSource = l
            ' The MTInvoiceDoc and MTInvoiceUnitGEDoc captions both use Summ, even though their
            ' data lives in different print classes.
            Case BusinessObjects.DocumentType.MTInvoiceDoc
                Dim l As New BindingList(Of BusinessObjects.MTInvoiceGEPrint)
                If Not IsNothing(source) AndAlso Not IsNothing(TryCast(source, BusinessObjects.MTInvoiceGEPrint)) Then
                    Dim doc As BusinessObjects.MTInvoiceGEPrint = CType(source, BusinessObjects.MTInvoiceGEPrint)
                    l.Add(doc)
                    text = doc.DocNum.LeftAlign(13) & " " & doc.Summ.CurrencyFormat
                    If Not doc.DocDate Is Nothing Then
                        text = doc.DocDate.ToString & " " & text
                    End If
                End If
                DataSource = l
            ' A source typed as MTInvoiceGEPrint is rejected here, because this Case accepts only
            ' MTInvoiceUnitGEPrint.
            Case BusinessObjects.DocumentType.MTInvoiceUnitGEDoc
                Dim l As New BindingList(Of BusinessObjects.MTInvoiceUnitGEPrint)
                If Not IsNothing(source) AndAlso Not IsNothing(TryCast(source, BusinessObjects.MTInvoiceUnitGEPrint)) Then
                    Dim doc As BusinessObjects.MTInvoiceUnitGEPrint = CType(source, BusinessObjects.MTInvoiceUnitGEPrint)
                    l.Add(doc)
                    text = doc.DocNum.LeftAlign(13) & " " & doc.Summ.CurrencyFormat
                    If Not doc.DocDate Is Nothing Then
                        text = doc.DocDate.ToString & " " & text
                    End If
                End If
                DataSource = l
            ' Both return cases build their caption from Summ; only the accepted print class
            ' differs.
            Case BusinessObjects.DocumentType.MTReturnFromCustomerDoc
                Dim l As New BindingList(Of BusinessObjects.MTReturnFromCustomerGEPrint)
                If Not IsNothing(source) AndAlso Not IsNothing(TryCast(source, BusinessObjects.MTReturnFromCustomerGEPrint)) Then
                    Dim doc As BusinessObjects.MTReturnFromCustomerGEPrint = CType(source, BusinessObjects.MTReturnFromCustomerGEPrint)
                    l.Add(doc)
                    text = doc.DocNum.LeftAlign(13) & " " & doc.Summ.CurrencyFormat
                    If Not doc.DocDate Is Nothing Then
                        text = doc.DocDate.ToString & " " & text
                    End If
                End If
                DataSource = l
            Case BusinessObjects.DocumentType.MTReturnToSupplierDoc
                Dim l As New BindingList(Of BusinessObjects.MTReturnToSupplierPrint)
                If Not IsNothing(source) AndAlso Not IsNothing(TryCast(source, BusinessObjects.MTReturnToSupplierPrint)) Then
                    Dim doc As BusinessObjects.MTReturnToSupplierPrint = CType(source, BusinessObjects.MTReturnToSupplierPrint)
                    l.Add(doc)
                    text = doc.DocNum.LeftAlign(13) & " " & doc.Summ.CurrencyFormat
                    If Not doc.DocDate Is Nothing Then
                        text = doc.DocDate.ToString & " " & text
                    End If
                End If
                DataSource = l
            ' Retail invoices follow the same caption rule as the other invoice cases, showing
            ' DocNum and Summ.
            Case BusinessObjects.DocumentType.MTInvoiceRetailDoc
                Dim l As New BindingList(Of BusinessObjects.MTInvoiceRetailPrint)
                If Not IsNothing(source) AndAlso Not IsNothing(TryCast(source, BusinessObjects.MTInvoiceRetailPrint)) Then
                    Dim doc As BusinessObjects.MTInvoiceRetailPrint = CType(source, BusinessObjects.MTInvoiceRetailPrint)
                    l.Add(doc)
                    text = doc.DocNum.LeftAlign(13) & " " & doc.Summ.CurrencyFormat
                    If Not doc.DocDate Is Nothing Then
                        text = doc.DocDate.ToString & " " & text
                    End If
                End If
                DataSource = l
            ' InvoiceForPayPrint is the only class this Case accepts. Its caption uses Summ.
            Case BusinessObjects.DocumentType.InvoiceForPayDoc
                Dim l As New BindingList(Of BusinessObjects.InvoiceForPayPrint)
                If Not IsNothing(source) AndAlso Not IsNothing(TryCast(source, BusinessObjects.InvoiceForPayPrint)) Then
                    Dim doc As BusinessObjects.InvoiceForPayPrint = CType(source, BusinessObjects.InvoiceForPayPrint)
                    l.Add(doc)
                    text = doc.DocNum.LeftAlign(13) & " " & doc.Summ.CurrencyFormat
                    If Not doc.DocDate Is Nothing Then
                        text = doc.DocDate.ToString & " " & text
                    End If
                End If
                DataSource = l
            Case BusinessObjects.DocumentType.QWIncomeDoc
                Dim l As New BindingList(Of BusinessObjects.QWIncomePrint)
                If Not IsNothing(source) AndAlso Not IsNothing(TryCast(source, BusinessObjects.QWIncomePrint)) Then
                    Dim doc As BusinessObjects.QWIncomePrint = CType(source, BusinessObjects.QWIncomePrint)
                    l.Add(doc)
                    ' QW income, move and off show TotalSumm, while QW exploit shows Summ.
                    text = doc.DocNum.LeftAlign(13) & " " & doc.TotalSumm.CurrencyFormat
                    If Not doc.DocDate Is Nothing Then
                        text = doc.DocDate.ToString & " " & text
                    End If
                End If
                DataSource = l
            ' QW exploit is the one QW case whose caption uses Summ, not TotalSumm.
            Case BusinessObjects.DocumentType.QWExploitDoc
                Dim l As New BindingList(Of BusinessObjects.QWExploitPrint)
                If Not IsNothing(source) AndAlso Not IsNothing(TryCast(source, BusinessObjects.QWExploitPrint)) Then
                    Dim doc As BusinessObjects.QWExploitPrint = CType(source, BusinessObjects.QWExploitPrint)
                    l.Add(doc)
                    text = doc.DocNum.LeftAlign(13) & " " & doc.Summ.CurrencyFormat
                    If Not doc.DocDate Is Nothing Then
                        text = doc.DocDate.ToString & " " & text
                    End If
                End If
                DataSource = l
            ' QW move and QW off match QW income and show TotalSumm.
            Case BusinessObjects.DocumentType.QWMoveDoc
                Dim l As New BindingList(Of BusinessObjects.QWMovePrint)
                If Not IsNothing(source) AndAlso Not IsNothing(TryCast(source, BusinessObjects.QWMovePrint)) Then
                    Dim doc As BusinessObjects.QWMovePrint = CType(source, BusinessObjects.QWMovePrint)
                    l.Add(doc)
                    text = doc.DocNum.LeftAlign(13) & " " & doc.TotalSumm.CurrencyFormat
                    If Not doc.DocDate Is Nothing Then
                        text = doc.DocDate.ToString & " " & text
                    End If
                End If
                DataSource = l
            Case BusinessObjects.DocumentType.QWOffDoc
                Dim l As New BindingList(Of BusinessObjects.QWOffPrint)
                If Not IsNothing(source) AndAlso Not IsNothing(TryCast(source, BusinessObjects.QWOffPrint)) Then
                    Dim doc As BusinessObjects.QWOffPrint = CType(source, BusinessObjects.QWOffPrint)
                    l.Add(doc)
                    text = doc.DocNum.LeftAlign(13) & " " & doc.TotalSumm.CurrencyFormat
                    If Not doc.DocDate Is Nothing Then
                        text = doc.DocDate.ToString & " " & text
                    End If
                End If
                DataSource = l
            Case BusinessObjects.DocumentType.MTOverheadExpDoc
                Dim l As New BindingList(Of BusinessObjects.MTOverheadExpPrint)
                If Not IsNothing(source) AndAlso Not IsNothing(TryCast(source, BusinessObjects.MTOverheadExpPrint)) Then
                    Dim doc As BusinessObjects.MTOverheadExpPrint = CType(source, BusinessObjects.MTOverheadExpPrint)
                    l.Add(doc)
                    ' Overhead expenses get no amount in the caption, only date and number.
                    ' The same holds below for revaluation short, all FA types and the payroll
                    ' and HR types.
                    text = doc.DocNum.LeftAlign(13)
                    If Not doc.DocDate Is Nothing Then
                        text = doc.DocDate.ToString & " " & text
                    End If
                End If
                DataSource = l
            ' Revaluation documents get a caption with date and number only, so two revaluations
            ' with the same number and date look identical in the caption.
            Case BusinessObjects.DocumentType.MTRevaluationDoc
                Dim l As New BindingList(Of BusinessObjects.MTRevaluationPrint)
                If Not IsNothing(source) AndAlso Not IsNothing(TryCast(source, BusinessObjects.MTRevaluationPrint)) Then
                    Dim doc As BusinessObjects.MTRevaluationPrint = CType(source, BusinessObjects.MTRevaluationPrint)
                    l.Add(doc)
                    text = doc.DocNum.LeftAlign(13)
                    If Not doc.DocDate Is Nothing Then
                        text = doc.DocDate.ToString & " " & text
                    End If
                End If
                DataSource = l

            ' Received services and the four cases after them (the three revaluations and currency
            ' conversion) show SumNCC as their caption amount.
            Case BusinessObjects.DocumentType.ReceivedServiceDoc
                Dim l As New BindingList(Of BusinessObjects.ReceivedServicePrint)
                If Not IsNothing(source) AndAlso Not IsNothing(TryCast(source, BusinessObjects.ReceivedServicePrint)) Then
                    Dim doc As BusinessObjects.ReceivedServicePrint = CType(source, BusinessObjects.ReceivedServicePrint)
                    l.Add(doc)
                    text = doc.DocNum.LeftAlign(13) & " " & doc.SumNCC.CurrencyFormat
                    If Not doc.DocDate Is Nothing Then
                        text = doc.DocDate.ToString & " " & text
                    End If
                End If
                DataSource = l
            Case BusinessObjects.DocumentType.SyntAccRevaluationDoc
                Dim l As New BindingList(Of BusinessObjects.SyntAccRevaluationPrint)
                If Not IsNothing(source) AndAlso Not IsNothing(TryCast(source, BusinessObjects.SyntAccRevaluationPrint)) Then
                    Dim doc As BusinessObjects.SyntAccRevaluationPrint = CType(source, BusinessObjects.SyntAccRevaluationPrint)
                    l.Add(doc)
                    text = doc.DocNum.LeftAlign(13) & " " & doc.SumNCC.CurrencyFormat
                    If Not doc.DocDate Is Nothing Then
                        text = doc.DocDate.ToString & " " & text
                    End If
                End If
                DataSource = l

            Case BusinessObjects.DocumentType.PartnerRevaluationDoc
                Dim l As New BindingList(Of BusinessObjects.PartnerRevaluationPrint)
                If Not IsNothing(source) AndAlso Not IsNothing(TryCast(source, BusinessObjects.PartnerRevaluationPrint)) Then
                    Dim doc As BusinessObjects.PartnerRevaluationPrint = CType(source, BusinessObjects.PartnerRevaluationPrint)
                    l.Add(doc)
                    text = doc.DocNum.LeftAlign(13) & " " & doc.SumNCC.CurrencyFormat
                    If Not doc.DocDate Is Nothing Then
                        text = doc.DocDate.ToString & " " & text
                    End If
                End If
                DataSource = l

            Case BusinessObjects.DocumentType.SyntAccPartGroupRevaluationDoc
                Dim l As New BindingList(Of BusinessObjects.SyntAccPartGroupRevaluationPrint)
                If Not IsNothing(source) AndAlso Not IsNothing(TryCast(source, BusinessObjects.SyntAccPartGroupRevaluationPrint)) Then
                    Dim doc As BusinessObjects.SyntAccPartGroupRevaluationPrint = CType(source, BusinessObjects.SyntAccPartGroupRevaluationPrint)
                    l.Add(doc)
                    text = doc.DocNum.LeftAlign(13) & " " & doc.SumNCC.CurrencyFormat
                    If Not doc.DocDate Is Nothing Then
                        text = doc.DocDate.ToString & " " & text
                    End If
                End If
                DataSource = l

            ' Currency conversion shares the SumNCC caption rule with the revaluation cases but
            ' has its own print class.
            Case BusinessObjects.DocumentType.CurrencyConversionDoc
                Dim l As New BindingList(Of BusinessObjects.CurrencyConversionPrint)
                If Not IsNothing(source) AndAlso Not IsNothing(TryCast(source, BusinessObjects.CurrencyConversionPrint)) Then
                    Dim doc As BusinessObjects.CurrencyConversionPrint = CType(source, BusinessObjects.CurrencyConversionPrint)
                    l.Add(doc)
                    text = doc.DocNum.LeftAlign(13) & " " & doc.SumNCC.CurrencyFormat
                    If Not doc.DocDate Is Nothing Then
                        text = doc.DocDate.ToString & " " & text
                    End If
                End If
                DataSource = l

            ' FA stock taking accepts only FAStockTakingPrint, so a material stock-taking print
            ' object passed with this code produces an empty list.
            Case BusinessObjects.DocumentType.FAStockTakingDoc
                Dim l As New BindingList(Of BusinessObjects.FAStockTakingPrint)
                If Not IsNothing(source) AndAlso Not IsNothing(TryCast(source, BusinessObjects.FAStockTakingPrint)) Then
                    Dim doc As BusinessObjects.FAStockTakingPrint = CType(source, BusinessObjects.FAStockTakingPrint)
                    l.Add(doc)
                    text = doc.DocNum.LeftAlign(13)
                    If Not doc.DocDate Is Nothing Then
                        text = doc.DocDate.ToString & " " & text
                    End If
                End If
                DataSource = l
            ' These five fixed-asset operations share one print class and therefore one data
            ' shape. This grouping mirrors the FAMovePrint bindings in
            ' InitDesignerByDocumentType; a type added to one place must be added to the
            ' other.
            Case BusinessObjects.DocumentType.FAPIO_PuttingIntoOperationDoc,
                BusinessObjects.DocumentType.FAMOV_MovementDoc,
                BusinessObjects.DocumentType.FATMP_TemporaryDemountingDoc,
                BusinessObjects.DocumentType.FARIO_ReturnInOperationDoc,
                BusinessObjects.DocumentType.FAOFF_WriteOffDoc
                ' The list holds FAMovePrint, so a template built from any of the five
                ' designer bindings can consume it.
                Dim l As New BindingList(Of BusinessObjects.FAMovePrint)
                ' A source of class FAMovePrint is accepted for any of the five codes. The method
                ' does not check which of the five operations that object describes, so a mismatch
                ' still prints.
                If Not IsNothing(source) AndAlso Not IsNothing(TryCast(source, BusinessObjects.FAMovePrint)) Then
                    Dim doc As BusinessObjects.FAMovePrint = CType(source, BusinessObjects.FAMovePrint)
                    l.Add(doc)
                    text = doc.DocNum.LeftAlign(13)
                    If Not doc.DocDate Is Nothing Then
                        text = doc.DocDate.ToString & " " & text
                    End If
                End If
                DataSource = l
            ' Same pairing as in InitDesignerByDocumentType; both operations print through
            ' FAPPPPrint.
            Case BusinessObjects.DocumentType.FAPUR_PurchaseDoc, BusinessObjects.DocumentType.FAPPP_PurchasePuttingDoc
                Dim l As New BindingList(Of BusinessObjects.FAPPPPrint)
                ' A FAPPPPrint source is accepted for either FAPUR_PurchaseDoc or
                ' FAPPP_PurchasePuttingDoc; the caption depends only on the object.
                If Not IsNothing(source) AndAlso Not IsNothing(TryCast(source, BusinessObjects.FAPPPPrint)) Then
                    Dim doc As BusinessObjects.FAPPPPrint = CType(source, BusinessObjects.FAPPPPrint)
                    l.Add(doc)
                    text = doc.DocNum.LeftAlign(13)
                    If Not doc.DocDate Is Nothing Then
                        text = doc.DocDate.ToString & " " & text
                    End If
                End If
                DataSource = l
            ' Same pairing as in InitDesignerByDocumentType; both operations print through
            ' FARECPrint.
            Case BusinessObjects.DocumentType.FAREC_ReconstructionDoc, BusinessObjects.DocumentType.FAPRT_PartialLiquidationDoc
                Dim l As New BindingList(Of BusinessObjects.FARECPrint)
                ' FARECPrint objects are accepted under both the reconstruction and the partial
                ' liquidation codes, and the caption is built the same way for each.
                If Not IsNothing(source) AndAlso Not IsNothing(TryCast(source, BusinessObjects.FARECPrint)) Then
                    Dim doc As BusinessObjects.FARECPrint = CType(source, BusinessObjects.FARECPrint)
                    l.Add(doc)
                    text = doc.DocNum.LeftAlign(13)
                    If Not doc.DocDate Is Nothing Then
                        text = doc.DocDate.ToString & " " & text
                    End If
                End If
                DataSource = l
            ' The payroll cases accept only their own print class, and each produces a caption
            ' with date and number only.
            Case BusinessObjects.DocumentType.WG_SocBenefitCalcDoc
                Dim l As New BindingList(Of BusinessObjects.BenefitCalcPrint)
                If Not IsNothing(source) AndAlso Not IsNothing(TryCast(source, BusinessObjects.BenefitCalcPrint)) Then
                    Dim doc As BusinessObjects.BenefitCalcPrint = CType(source, BusinessObjects.BenefitCalcPrint)
                    l.Add(doc)
                    text = doc.DocNum.LeftAlign(13)
                    If Not doc.DocDate Is Nothing Then
                        text = doc.DocDate.ToString & " " & text
                    End If
                End If
                DataSource = l

            Case BusinessObjects.DocumentType.WG_PaymentDoc
                Dim l As New BindingList(Of BusinessObjects.PaymentsPrint)
                If Not IsNothing(source) AndAlso Not IsNothing(TryCast(source, BusinessObjects.PaymentsPrint)) Then
                    Dim doc As BusinessObjects.PaymentsPrint = CType(source, BusinessObjects.PaymentsPrint)
                    l.Add(doc)
                    text = doc.DocNum.LeftAlign(13)
                    If Not doc.DocDate Is Nothing Then
                        text = doc.DocDate.ToString & " " & text
                    End If
                End If
                DataSource = l

            ' This payroll case uses WG_PaymentsFromAccountPrint, the same class as the designer
            ' binding for WG_PaymentsFromAccDoc.
            Case BusinessObjects.DocumentType.WG_PaymentsFromAccDoc
                Dim l As New BindingList(Of BusinessObjects.WG_PaymentsFromAccountPrint)
                If Not IsNothing(source) AndAlso Not IsNothing(TryCast(source, BusinessObjects.WG_PaymentsFromAccountPrint)) Then
                    Dim doc As BusinessObjects.WG_PaymentsFromAccountPrint = CType(source, BusinessObjects.WG_PaymentsFromAccountPrint)
                    l.Add(doc)
                    text = doc.DocNum.LeftAlign(13)
                    If Not doc.DocDate Is Nothing Then
                        text = doc.DocDate.ToString & " " & text
                    End If
                End If
                DataSource = l

            Case BusinessObjects.DocumentType.WG_AutoFeeHoldDoc
                Dim l As New BindingList(Of BusinessObjects.WG_AutoFeeHoldPrint)
                If Not IsNothing(source) AndAlso Not IsNothing(TryCast(source, BusinessObjects.WG_AutoFeeHoldPrint)) Then
                    Dim doc As BusinessObjects.WG_AutoFeeHoldPrint = CType(source, BusinessObjects.WG_AutoFeeHoldPrint)
                    l.Add(doc)
                    text = doc.DocNum.LeftAlign(13)
                    If Not doc.DocDate Is Nothing Then
                        text = doc.DocDate.ToString & " " & text
                    End If
                End If
                DataSource = l


#Region "HR"
            ' The HR orders follow the same rule: one list per call, one element if the class
            ' matches, and a caption with no amount.
            Case BusinessObjects.DocumentType.HR_InOrderDoc
                Dim l As New BindingList(Of BusinessObjects.HR_InOrderPrint)
                If Not IsNothing(source) AndAlso Not IsNothing(TryCast(source, BusinessObjects.HR_InOrderPrint)) Then
                    Dim doc As BusinessObjects.HR_InOrderPrint = CType(source, BusinessObjects.HR_InOrderPrint)
                    l.Add(doc)
                    text = doc.DocNum.LeftAlign(13)
                    If Not doc.DocDate Is Nothing Then
                        text = doc.DocDate.ToString & " " & text
                    End If
                End If
                DataSource = l
            Case BusinessObjects.DocumentType.HR_TransferOrderDoc
                Dim l As New BindingList(Of BusinessObjects.HR_TransferOrderPrint)
                If Not IsNothing(source) AndAlso Not IsNothing(TryCast(source, BusinessObjects.HR_TransferOrderPrint)) Then
                    Dim doc As BusinessObjects.HR_TransferOrderPrint = CType(source, BusinessObjects.HR_TransferOrderPrint)
                    l.Add(doc)
                    text = doc.DocNum.LeftAlign(13)
                    If Not doc.DocDate Is Nothing Then
                        text = doc.DocDate.ToString & " " & text
                    End If
                End If
                DataSource = l
            ' The last Case. A code past this point, including 100 and 140, leaves DataSource as
            ' the caller passed it.
            Case BusinessObjects.DocumentType.HR_OffOrderDoc
                Dim l As New BindingList(Of BusinessObjects.HR_OffOrderPrint)
                If Not IsNothing(source) AndAlso Not IsNothing(TryCast(source, BusinessObjects.HR_OffOrderPrint)) Then
                    Dim doc As BusinessObjects.HR_OffOrderPrint = CType(source, BusinessObjects.HR_OffOrderPrint)
                    l.Add(doc)
                    text = doc.DocNum.LeftAlign(13)
                    If Not doc.DocDate Is Nothing Then
                        text = doc.DocDate.ToString & " " & text
                    End If
                End If
                DataSource = l
#End Region
        End Select
        ' Stays "" when DocType has no Case or when source did not match the expected print
        ' class.
        Return text
    End Function

    ''' <summary>
    ''' False only when DocType is 150; every other code, including unmatched ones, returns
    ''' True.
    ''' </summary>
    Public ReadOnly Property PrintAsInfo As Boolean Implements IDocumentPrint.PrintAsInfo
        Get
            ' Comparison binds tighter than Not in VB, so this negates the Boolean result of
            ' DocType = 150 and is not a bitwise Not of DocType. For example, 150 gives False and
            ' 149 gives True.
            Return Not DocType = 150
        End Get
    End Property

    ''' <summary>
    ''' Set by the constructor and writable afterwards. Every method reads it at call time, so
    ''' changing it switches which branch later calls take.
    ''' </summary>
    Public Property DocType As Byte Implements IDocumentPrint.DocType

    ''' <summary>
    ''' The value does not depend on DocType or on any state of this instance, so every DocPrint
    ''' returns the same company name at a given moment.
    ''' </summary>
    Public ReadOnly Property CompanyName As String Implements IDocumentPrint.CompanyName
        Get
            ' Read from Main.BOS.CoreParams on each access, not stored in this instance.
            Return Main.BOS.CoreParams.CompanyName
        End Get
    End Property
End Class
