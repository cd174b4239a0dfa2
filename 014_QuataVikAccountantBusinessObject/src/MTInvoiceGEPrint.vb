' Turns an MTInvoiceGE document into flat, print-ready values for a combined invoice and waybill
' printout. The constructor does all the work in one pass. It loads the shipping, transport and
' shipping-cost lookup lists before anything else, because the Get*Type helpers read them while
' the header is mapped. It then copies and formats the header, supplier and buyer fields, and
' converts each specification row into an MTInvoiceGridRow carrying both document-currency amounts
' and amounts scaled by the exchange rate. Every row goes into ItemList, and rows with item type
' "1" also go into MTList. The WayBill totals sum MTList, the plain totals sum ItemList, and the
' amount-in-words properties are computed from those totals and Summ each time they are read.
Imports System.ComponentModel
Imports QuataVik.Accountant.BusinessObjects.PrintUtils
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core
Imports QuataVik.Core.DirectoriesInner
Imports QuataVik.Accountant.BusinessObjects.Services
Imports CoreResources = QuataVik.Core.Resources

''' <summary>
''' Implementing IAnalyticable lets callers read the two analytic group codes and captions through
''' that interface, without depending on this print class.
''' </summary>
Public Class MTInvoiceGEPrint

    Implements IAnalyticable

#Region "Properties"

    ''' <summary>
    ''' The constructor creates this for the period from the first day of the current month up to
    ''' today, not for the document date.
    ''' </summary>
    Public Property Formulas As FormulaEngine

    ''' <summary>
    ''' Assigned as the last step of the constructor, after all document fields and rows have been
    ''' mapped.
    ''' </summary>
    Public Property Company As CompanyRequisites
    ''' <summary>
    ''' Արտագրուղ (իրավաբանական և գործնական հասցեները, հաշվի համարը, բանկը, ներկայացուցչի անուն ազգանունը, պաշտոնը)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Supplier As InvSupplierInfo

    ''' <summary>
    ''' Պատվիրատու (անվանումը, իրավաբանական և գործնական հասցեները, հաշվի համարը, բանկը, ներկայացուցչի անուն ազգանունը, պաշտոնը) 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Buyer As InvBuyerInfo

    ''' <summary>
    ''' Փաստաթղթի համարը
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property DocNum As String = String.Empty
    ''' <summary>
    ''' These four stay empty when the document date is Date.MinValue. Otherwise DocDate holds the
    ''' FormatDDMMYY text, and the other three hold the day number, month name and year converted to
    ''' strings.
    ''' </summary>
    Public Property DocDate As String = String.Empty
    Public Property DocDateDay As String = String.Empty
    Public Property DocDateMonthInWords As String = String.Empty
    Public Property DocDateYear As String = String.Empty
    ''' <summary>
    ''' Նկարագրությունը
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Comment As String = String.Empty

    ''' <summary>
    ''' Ընդամենը
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property TotalDSumm As Decimal = 0D
    ''' <summary>
    ''' This is text, not a number: the formatted ItemList net total, then, unless VATType is "3", a
    ''' carriage return and the document VAT scaled by the exchange rate.
    ''' </summary>
    Public Property TotalSumm As String = String.Empty
    ''' <summary>
    ''' Carriage-return-separated lines built from Doc.Summ and Doc.SummVAT without exchange
    ''' conversion; the number of lines depends on VATType and matches DocumentsTotalLabel line for
    ''' line.
    ''' </summary>
    Public Property TotalInvSumm As String = String.Empty
    ''' <summary>
    ''' These totals are sums over ItemList rows, each rounded to 2 decimals after summing, not per
    ''' row.
    ''' </summary>
    Public Property TotalVATSumm As Decimal = 0D
    Public Property TotalSumWithVAT As Decimal = 0D
    Public Property TotalExciseSumm As Decimal = 0D
    ''' <summary>
    ''' Same sums as the plain totals, but taken over MTList only, so they cover just the rows whose
    ''' item type is "1".
    ''' </summary>
    Public Property WayBillTotalVATSumm As Decimal = 0D
    Public Property WayBillTotalSumWithVAT As Decimal = 0D
    Public Property WayBillTotalExciseSumm As Decimal = 0D
    Public Property WayBillTotalDSumm As Decimal = 0D
    Public Property WayBillTotalSumm As String = String.Empty
    ''' <summary>
    ''' Doc.Summ scaled by rate over base and rounded to 2 decimals; the amount-in-words properties
    ''' start from this value.
    ''' </summary>
    Public Property Summ As Decimal = 0D
    Public Property WayBillSumm As Decimal = 0D
    ''' <summary>
    ''' Caption lines for the totals block chosen by VATType; stays empty for any VATType other than
    ''' "1" to "4".
    ''' </summary>
    Public Property DocumentsTotalLabel As String = String.Empty

    ''' <summary>
    ''' Արտագրման ամսաթիվ
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SuppDate As New DateSeparated

    ''' <summary>
    ''' Այլ տեղեկություններ 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property WaybillNumber As String = String.Empty
    Public Property InvoiceNumber As String = String.Empty
    Public Property ShippingType As String = String.Empty
    Public Property StartAddress As String = String.Empty
    Public Property ShippingStartDate As String = String.Empty
    Public Property ShippingStartDateDay As String = String.Empty
    Public Property ShippingStartDateMonthInWords As String = String.Empty
    Public Property ShippingStartDateYear As String = String.Empty
    Public Property ShippingStartTime As String = String.Empty
    Public Property EndAddress As String = String.Empty
    Public Property TransportType As String = String.Empty
    ''' <summary>
    ''' The constructor may overwrite CarNumber, Trailer, DriverID and EndAddress with "X",
    ''' depending on the document's shipping type, transport type and trailer.
    ''' </summary>
    Public Property CarNumber As String = String.Empty
    Public Property DriverID As String = String.Empty
    Public Property DriverName As String = String.Empty
    Public Property Trailer As String = String.Empty
    Public Property ShippingCostType As String = String.Empty
    ''' <summary>
    ''' Forced to 0 when the document's transport type is not "1", whatever amount the document
    ''' holds.
    ''' </summary>
    Public Property ShippingCostAmount As Decimal = 0D
    Public Property SubmitPerson As String = String.Empty
    Public Property ReceiverPerson As String = String.Empty

    ''' <summary>
    ''' Codes are copied from the document; captions are resolved through
    ''' Utils.GetAnalyticCaptionByCode, with True passed for group 1 and False for group 2.
    ''' </summary>
    Public Property AnalyticGroup1Code As String = String.Empty Implements IAnalyticable.AnalyticGroup1Code
    Public Property AnalyticGroup1Caption As String = String.Empty Implements IAnalyticable.AnalyticGroup1Caption
    Public Property AnalyticGroup2Code As String = String.Empty Implements IAnalyticable.AnalyticGroup2Code
    Public Property AnalyticGroup2Caption As String = String.Empty Implements IAnalyticable.AnalyticGroup2Caption

#End Region

    ''' <summary>
    ''' Ապրանքներ ցուցակ
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property MTList As New BindingList(Of MTInvoiceGridRow)
    ''' <summary>
    ''' Holds every specification row in document order. MTList holds the same row instances
    ''' filtered to item type "1", so a change to a shared row shows in both lists.
    ''' </summary>
    Public Property ItemList As New BindingList(Of MTInvoiceGridRow)
    ''' <summary>
    ''' Reused for each loop iteration in the constructor; afterwards it refers to the last row
    ''' built.
    ''' </summary>
    Private ListRow As MTInvoiceGridRow
    ''' <summary>
    ''' Passed into GetBankCaptionBySettlementAccount and read back afterwards, first for the
    ''' supplier and then, after being reset to empty, for the buyer.
    ''' </summary>
    Private BankCode As String = String.Empty
    ''' <summary>
    ''' VAT rate copied onto rows whose VAT flag is set; it stays 0 unless VATType is "1" or "2".
    ''' </summary>
    Private mVATPercent As Decimal
    ''' <summary>
    ''' Code/caption lookup lists filled at the start of the constructor and searched by the three
    ''' private Get*Type functions.
    ''' </summary>
    Private mShippingTypes As List(Of Core.DirectoriesInner.CodeCaptionPairsRow)
    Private mShippingCostTypes As List(Of Core.DirectoriesInner.CodeCaptionPairsRow)
    Private mTransportTypes As List(Of Core.DirectoriesInner.CodeCaptionPairsRow)

    ''' <summary>
    ''' Maps the whole document once; nothing is recalculated later, so a change to Doc after
    ''' construction is not reflected here.
    ''' </summary>
    Public Sub New(Doc As MTInvoiceGE, ByVal BOS As BusinessObjectsServer)
        Supplier = New InvSupplierInfo()
        Buyer = New InvBuyerInfo()

        ' These lists must be loaded before the With block, because GetShippingType,
        ' GetTransportType and GetShippingCostType search them.
        mShippingTypes = BOS.GetShippingTypesDataProviderInnerDir(True, False).Execute(Nothing)
        mTransportTypes = BOS.GetTransportTypesDataProviderInnerDir(True, False).Execute(Nothing)
        mShippingCostTypes = BOS.GetShippingCostsTypesDataProviderInnerDir(False).Execute(Nothing)

        Formulas = BOS.GetFormulaEngine(DateSerial(Year(Today), Month(Today), 1), Today)

        Dim newdoc = Doc
        Dim CurrExchngRate As Decimal = 0D
        Dim CurrExchngBase As Decimal = 0D
        Dim cursumvatonly As Decimal = 0D
        Dim VATType As String = String.Empty
        ' The supplier's tax code comes from BOS.Params, not from the document.
        Supplier.TaxCodeSeparated = New TaxCodeSeparatedClass(BOS.Params.TaxCode)

        With newdoc
            CurrExchngBase = .CurrExChngBase
            CurrExchngRate = .CurrExChngRate

            '  Բաժին 1
            'Փաստաթղթի համարը
            DocNum = .DocNum.Trim

            AnalyticGroup1Code = .AnalyticGroup1
            AnalyticGroup2Code = .AnalyticGroup2
            AnalyticGroup1Caption = Utils.GetAnalyticCaptionByCode(BOS, .AnalyticGroup1, True)
            AnalyticGroup2Caption = Utils.GetAnalyticCaptionByCode(BOS, .AnalyticGroup2, False)

            ' A Date.MinValue document date is treated as no date, and all four date fields stay
            ' empty.
            If .DocDate <> Date.MinValue Then
                DocDate = .DocDate.FormatDDMMYY
                SuppDate.DoSeparateDate(.DocDate)
                DocDateDay = Day(.DocDate)
                DocDateMonthInWords = .DocDate.MonthName(False, True)
                DocDateYear = Year(.DocDate)
            End If

            Comment = .Comment.Trim

            VATType = .VATType.Trim
            WaybillNumber = .WayBillN
            InvoiceNumber = .InvoiceN

            ' A code that is not in the lookup list yields an empty caption rather than the raw
            ' code.
            ShippingType = GetShippingType(.ShippingType)

            StartAddress = .ShippingAddressStart
            ' ShippingStartDate is nullable. When it is Nothing, the four shipping-date strings
            ' keep their empty defaults.
            If Not .ShippingStartDate Is Nothing Then
                Dim sts As Date = .ShippingStartDate.Value
                ShippingStartDate = sts.FormatDDMMYY
                ShippingStartDateDay = Day(sts)
                ShippingStartDateMonthInWords = sts.MonthName(False, True)
                ShippingStartDateYear = Year(sts)

            End If

            ShippingStartTime = .ShippingStartTime
            EndAddress = .ShippingAddressEnd
            ' Trims the document's own TransportType in place, so both the lookup below and the
            ' later comparison with "1" use the trimmed code.
            .TransportType = .TransportType.Trim
            TransportType = GetTransportType(.TransportType)
            CarNumber = .CarNumber
            DriverID = .DriverID
            DriverName = .DriverPerson
            Trailer = .ShippingTrailer
            ShippingCostType = GetShippingCostType(.ShippingCostsType)

            ShippingCostAmount = .ShippingCostsSumm
            SubmitPerson = .SubmittPerson
            ReceiverPerson = .ReceiverPerson

            ' For type "2" outside the Armenia localization, the rate is re-based onto a price
            ' that already includes VAT. For example, VAT 20 gives 20 / 120 * 100 = 16.666...,
            ' which rounds to 16.67.
            If VATType = "1" Then
                mVATPercent = BOS.Params.VAT
            ElseIf VATType = "2" Then
                If SettingsHelper.Localization = Localizations.Armenia Then
                    mVATPercent = BOS.Params.VATIncluded
                Else
                    mVATPercent = BOS.Params.VAT
                    mVATPercent = (mVATPercent / (mVATPercent + 100D)) * 100D
                    mVATPercent = mVATPercent.RoundAs(2)
                End If

            End If

            ' Each label line corresponds to one line of TotalInvSumm for the same VATType.
            If VATType = "1" Then
                DocumentsTotalLabel = CoreResources.Total & "(" & CoreResources.CostWithoutVAT & ")" & ControlChars.Cr & CoreResources.OptionsVAT & ControlChars.Cr & CoreResources.Total
            ElseIf VATType = "2" Then
                DocumentsTotalLabel = CoreResources.Total & "(" & CoreResources.CostWithInVAT & ")" & ControlChars.Cr & CoreResources.OptionsVAT
            ElseIf VATType = "3" Then
                DocumentsTotalLabel = CoreResources.Total
            ElseIf VATType = "4" Then
                DocumentsTotalLabel = CoreResources.Total & ControlChars.Cr & CoreResources.OptionsVAT
            End If

            '  Բաժին 2
            '  Մատակարար

            'Մատակարարի անվանումը
            Supplier.Name = BOS.CoreParams.CompanyName
            'Մատակարարի իրավաբանական հասցեն
            Supplier.Address = BOS.Params.CompanyAddress
            Supplier.PhoneNumber = BOS.Params.Phone
            'Մատակարարի իրավաբանական հասցեն
            Supplier.LegalAddresses = Supplier.Address

            'Մատակարարի գործնական հասցեն
            Supplier.BusinessAddresses = .SupplierBusinessAddress

            ' Falls back to the company business address from BOS.Params when the document's
            ' supplier business address is blank.
            Dim SBAddress As String = IIf(String.IsNullOrWhiteSpace(.SupplierBusinessAddress), BOS.Params.CompanyBusAddr, .SupplierBusinessAddress.Trim).ToString()

            ' One address line is printed when the business address is blank or equals the legal
            ' address; otherwise the label and the value each get two carriage-return-separated
            ' lines.
            If String.IsNullOrWhiteSpace(SBAddress) OrElse SBAddress = BOS.Params.CompanyAddress Then
                Supplier.AddressLabel = CoreResources.Address
                Supplier.Address = BOS.Params.CompanyAddress

            Else
                Supplier.AddressLabel = String.Concat(CoreResources.LegalAddresses, ControlChars.Cr, CoreResources.BusinessAddresses)
                Supplier.Address = String.Concat(BOS.Params.CompanyAddress, ControlChars.Cr, SBAddress.Trim)

            End If

            'Հաշվի համարը
            Supplier.Bank = BOS.CS.GetBankCaptionBySettlementAccount(.SupplierSettlAcc.Trim, BankCode)
            ' Holds the bank code that GetBankCaptionBySettlementAccount wrote into BankCode for
            ' the supplier account.
            Supplier.BankCode = BankCode
            'Բանկ
            Supplier.SettlementAccount = .SupplierSettlAcc.Trim
            Supplier.TaxPayerID = BOS.Params.TaxCode

            ' Produces text such as "Name (TaxCode)" from the company name and the BOS tax code.
            Supplier.Name_TaxPayerID = $"{Supplier.Name} ({Supplier.TaxPayerID})"
            Supplier.ManagerName = .SupplierMngName.Trim
            Supplier.ManagerPost = .SupplierMngPost.Trim
            Supplier.ChiefAccountantPost = .SupplierChiefAccPost.Trim
            Supplier.ChiefAccountantFIO = .SupplierChiefAccName.Trim

            '  Բաժին 3
            '  Գնորդ
            Buyer.Code = .BuyerCode
            ' Built from the document's buyer tax code, in the same way as the supplier's tax code
            ' is built from BOS.Params.
            Buyer.TaxCodeSeparated = New TaxCodeSeparatedClass(.BuyerTaxCode)
            Buyer.TaxPayerID = .BuyerTaxCode
            'Գնորդի անձնագրային համար, Գործունեության տեսակ
            If Not String.IsNullOrWhiteSpace(.BuyerStateRegNum) Then
                ' A state registration number puts both values on two lines; with only a tax code
                ' there is one line; when both are blank, neither field is set.
                Buyer.TaxCodeStateRegNum = .BuyerTaxCode & ControlChars.Cr & .BuyerStateRegNum
                Buyer.TaxCodeStateRegNumLabel = CoreResources.OptionsTaxCode & ControlChars.Cr & CoreResources.OptionsStateRegister
            ElseIf Not String.IsNullOrWhiteSpace(.BuyerTaxCode) Then
                Buyer.TaxCodeStateRegNum = .BuyerTaxCode
                Buyer.TaxCodeStateRegNumLabel = CoreResources.OptionsTaxCode
            End If

            'Գնորդի անվանումը հարկային ծածկագիրը և փոխադրվողի տվյալները
            Buyer.Name = .BuyerName.Trim
            'Գնորդի անունը, ապա տրանսպորտային միջոցի տեսակ
            If .ShippingType = CStr(3) Then

                ' Shipping type code "3" replaces the destination, driver ID and car number with
                ' "X" and clears the driver name and transport caption.
                EndAddress = "X"
                DriverID = "X"
                DriverName = String.Empty
                TransportType = String.Empty
                CarNumber = "X"
            End If

            ' Any transport type other than "1" replaces the earlier lookup results: car and
            ' trailer become "X", the cost type becomes the Buyer resource caption, and the cost
            ' amount becomes 0.
            If Not .TransportType = CStr(1) Then
                CarNumber = "X"
                Trailer = "X"
                ShippingCostType = CoreResources.Buyer
                ShippingCostAmount = 0

            End If
            'Գնորդի անվանումը, բեռնատար տրանսպորտային միջոցի սեփականատերը
            'Գնորդի իրավաբանական հասցեն
            If String.IsNullOrWhiteSpace(.ShippingTrailer) Then
                ' A blank trailer on the document is also printed as "X", even when the transport
                ' type is "1".
                Trailer = "X"
            End If
            ' A PartnerID of -1 means the partner is found by buyer code; otherwise it is found by
            ' ID. If no partner is found, FullName and PhoneNumber stay unset.
            If Not String.IsNullOrWhiteSpace(.BuyerCode) Then
                Dim Partner As PartnersCacheRow = Nothing
                If .PartnerID = -1 Then
                    Partner = BOS.Cache.Partners.GetPartnerByCode(.BuyerCode, True)
                Else
                    Partner = BOS.Cache.Partners.GetPartnerByID(.PartnerID, True)
                End If
                If Not Partner Is Nothing Then
                    ' Prefers the partner's full caption and falls back to the short caption when
                    ' the full caption is blank.
                    Buyer.FullName = If(String.IsNullOrWhiteSpace(Partner.FullCaption), Partner.Caption, Partner.FullCaption)
                    Buyer.PhoneNumber = Partner.Phone
                End If
            Else
                ' Without a buyer code, the name typed on the document serves as the full name.
                Buyer.FullName = Buyer.Name
            End If


            Buyer.LegalAddresses = .BuyerLegalAddress.Trim


            'Գնորդի բիզնես հասցեն
            Buyer.BusinessAddresses = .BuyerBusinessAddress.Trim

            ' Same one-line or two-line address rule as for the supplier, comparing the trimmed
            ' business address with the trimmed legal address.
            If String.IsNullOrWhiteSpace(.BuyerBusinessAddress) OrElse .BuyerBusinessAddress.Trim = .BuyerLegalAddress.Trim Then
                Buyer.AddressLabel = CoreResources.Address
                Buyer.Address = .BuyerLegalAddress.Trim
            Else
                Buyer.AddressLabel = String.Concat(CoreResources.LegalAddresses, ControlChars.Cr, CoreResources.BusinessAddresses)
                Buyer.Address = String.Concat(.BuyerLegalAddress.Trim, ControlChars.Cr, .BuyerBusinessAddress.Trim)
            End If


            'Գնորդի հաշվի համարը
            Buyer.SettlementAccount = .BuyerSettlAcc
            ' Reset so that a buyer account with no resolvable bank does not inherit the
            ' supplier's bank code.
            BankCode = String.Empty
            Buyer.Bank = BOS.CS.GetBankCaptionBySettlementAccount(.BuyerSettlAcc, BankCode)

            Buyer.BankCode = BankCode
            'Գնորդի բանկը
            Buyer.ManagerName = .BuyerMngName.Trim
            Buyer.ManagerPost = .BuyerMngPost.Trim
            'Գնորդի ղեկավարի պաշտոնը
            Buyer.ChiefAccountantPost = .BuyerChiefAccPost.Trim
            'Գնորդի գլխավոր հաշվապահի պաշտոնը
            Buyer.ChiefAccountantFIO = .BuyerChiefAccName.Trim
            'Գնորդի գլխավոր հաշվապահի անուն ազգանունը

            Buyer.Contract = .Contract
            ' The contract date is optional; when it is Nothing, Buyer.ContractDate is left unset.
            If Not .ContractDate Is Nothing Then
                Buyer.ContractDate = .ContractDate.FormatDDMMYY
            End If

            Buyer.StateRegNumber = .BuyerStateRegNum
        End With

        ' Numbering runs over all rows, so MTList can show gaps. For example, if row 2 of 3 is not
        ' item type "1", MTList shows row numbers 1 and 3.
        Dim ListRowCounter As Integer = 1
        For Each row As MTInvoiceRetail.MTInvoiceSpecificationRow In Doc.MTList
            ListRow = New MTInvoiceGridRow
            With ListRow
                .RowNumber = ListRowCounter
                .Code = row.ItemCode
                .FullNameDir = row.FullName
                .NameDir = row.ShortName
                .Name = row.ItemName

                If row.ItemType = "1" Then
                    ' Only item type "1" rows get a description, taken from the materials cache. A
                    ' missing cache entry leaves the description unset.
                    Dim MaterialCache As MaterialsCacheRow = BOS.Cache.Materials().GetMaterialByCode(row.ItemCode, True)
                    If MaterialCache IsNot Nothing Then
                        .Description = MaterialCache.Description
                    End If
                End If

                .Quantity = row.Quantity
                .UnitBrief = row.UnitBrief

                ' A row without the VAT flag gets 0%, even when the document's VATType carries
                ' VAT.
                If row.VAT Then
                    .VATPercent = mVATPercent
                Else
                    .VATPercent = 0D
                End If
                ' Converts the row amount as amount * rate / base. For example, 100 at rate 400
                ' with base 1 gives 40000.00.
                .SumWithVAT = ((row.Summa * CurrExchngRate) / CurrExchngBase).RoundAs(2)
                .CurSumWithVAT = row.Summa

                ' For type "2", row.Summa already contains VAT, so the VAT part is extracted and
                ' subtracted to get the net amount. Each converted figure is rounded on its own,
                ' so SumVAT + Summ can differ from SumWithVAT by 0.01.
                If VATType = "2" Then
                    '  Եթե գինը ներառում է հարկը
                    If row.VAT Then

                        cursumvatonly = BOS.CS.CalcVATAmountByType(row.Summa, VATType, 2)
                        .SumVAT = (cursumvatonly * CurrExchngRate / CurrExchngBase).RoundAs(2)
                        .CurSumVAT = cursumvatonly
                        .Summ = (((row.Summa - cursumvatonly) * CurrExchngRate) / CurrExchngBase).RoundAs(2)
                        .CurSum = row.Summa - cursumvatonly
                    Else
                        .Summ = .SumWithVAT
                        .CurSum = .CurSumWithVAT

                    End If
                Else

                    ' For the other types, row.Summa is treated as the net amount; VAT, when
                    ' flagged, is computed from it and added on top of both the currency and the
                    ' converted gross amounts.
                    .Summ = .SumWithVAT
                    .CurSum = .CurSumWithVAT

                    If row.VAT Then

                        .CurSumVAT = BOS.CS.CalcVATAmountByType(row.Summa, VATType, 2)
                        .SumVAT = (.CurSumVAT * CurrExchngRate / CurrExchngBase).RoundAs(2)

                        .CurSumWithVAT += .CurSumVAT
                        .SumWithVAT += .SumVAT
                    End If
                End If

                ' With zero quantity the unit prices are skipped and keep their defaults, which
                ' avoids dividing by zero.
                If Not .Quantity = 0 Then
                    .InitialPrice = row.InitPrice
                    .CurPrice = .InitialPrice
                    .InitialSum = ((.InitialPrice / .Quantity)).RoundAs(4)

                    ' Unit price is rounded to 4 decimals. For example, Summ 1000 over quantity 3
                    ' gives 333.3333.
                    .Price = ((.Summ / .Quantity)).RoundAs(4)

                    If Doc.VATType = "2" Then
                        ' For type "2", the document's own row price is used as the VAT-inclusive
                        ' price instead of being derived from the sum.
                        .PriceWithVAT = row.Price
                    Else
                        .PriceWithVAT = ((.SumWithVAT / .Quantity)).RoundAs(4)
                    End If

                End If

                ' For type "2", the invoice sum is the converted gross amount; for the other types
                ' it is the raw row.Summa without conversion.
                If (VATType = "2") Then
                    .InvSumm = .SumWithVAT

                Else
                    .InvSumm = row.Summa

                End If

                If Not .Quantity = 0 Then
                    .InvPrice = ((.InvSumm) / .Quantity).RoundAs(4)
                End If

                .DiscountPercent = row.Discount
            End With

            ListRowCounter += 1
            ' Every row is added to ItemList, but only item type "1" rows are added to MTList,
            ' which feeds the WayBill totals.
            If row.ItemType = "1" Then
                MTList.Add(ListRow)
            End If
            ItemList.Add(ListRow)
        Next


        Summ = (Doc.Summ * CurrExchngRate / CurrExchngBase).RoundAs(2)

        ' Summing the rows after they are rounded can differ by cents from the converted
        ' document-level Summ computed above.
        WayBillTotalDSumm = MTList.Sum(Function(row) row.Summ).RoundAs(2)
        WayBillTotalVATSumm = MTList.Sum(Function(row) row.SumVAT).RoundAs(2)
        WayBillTotalSumWithVAT = MTList.Sum(Function(row) row.SumWithVAT).RoundAs(2)
        WayBillTotalExciseSumm = MTList.Sum(Function(row) row.ExciseSumm).RoundAs(2)

        TotalDSumm = ItemList.Sum(Function(row) row.Summ).RoundAs(2)
        TotalVATSumm = ItemList.Sum(Function(row) row.SumVAT).RoundAs(2)
        TotalSumWithVAT = ItemList.Sum(Function(row) row.SumWithVAT).RoundAs(2)
        TotalExciseSumm = ItemList.Sum(Function(row) row.ExciseSumm).RoundAs(2)

        TotalSumm = CurrencyFormat(TotalDSumm, 16, 2)
        WayBillTotalSumm = CurrencyFormat(WayBillTotalDSumm, 16, 2)

        ' Adds the VAT line to both the total text and the waybill total text, except for type
        ' "3", whose label has a single line.
        If Not VATType = "3" Then
            TotalSumm &= ControlChars.Cr & CurrencyFormat((Doc.SummVAT * CurrExchngRate / CurrExchngBase).RoundAs(2), 16, 2)
            WayBillTotalSumm &= ControlChars.Cr & CurrencyFormat(WayBillTotalVATSumm, 16, 2)

        End If

        If VATType = "1" Then
            ' Net, VAT and gross each go on their own line. For example, Summ 120 with SummVAT 20
            ' gives lines for 100, 20 and 120.
            TotalInvSumm = CurrencyFormat(Doc.Summ - Doc.SummVAT, 16, 2) & ControlChars.Cr & CurrencyFormat(Doc.SummVAT, 16, 2) & ControlChars.Cr & CurrencyFormat(Doc.Summ, 16, 2)


        ElseIf VATType = "2" Then
            TotalInvSumm = CurrencyFormat(Doc.Summ, 16, 2) & ControlChars.Cr & CurrencyFormat(Doc.SummVAT, 16, 2)

        ElseIf VATType = "3" Then
            TotalInvSumm = CurrencyFormat(Doc.Summ, 16, 2)

        ElseIf VATType = "4" Then
            ' The second line is zero formatted with the "F" specifier, so its decimal separator
            ' follows the current culture, for example "0.00".
            TotalInvSumm = CurrencyFormat(Doc.Summ, 16, 2) & ControlChars.Cr & $"{0:F}"
        End If


        ' Company requisites are loaded from BOS independently of the document.
        Company = New CompanyRequisites(BOS)
    End Sub

    ''' <summary>
    ''' Subtracts the ItemList VAT total from the converted document total and passes the result to
    ''' STOC with the Dram and Luma resource strings.
    ''' </summary>
    Public ReadOnly Property SumInWordsAMD As String
        Get
            Return (Summ - TotalVATSumm).STOC(Resources.Resources.Dram, Resources.Resources.Luma, True, True)
        End Get
    End Property

    ''' <summary>
    ''' Uses the converted document total as it is, so it includes any VAT already contained in
    ''' Doc.Summ.
    ''' </summary>
    Public ReadOnly Property SumWithVATInWordsAMD As String
        Get
            Return Summ.STOC(Resources.Resources.Dram, Resources.Resources.Luma, True, True)
        End Get
    End Property

    ''' <summary>
    ''' Net waybill amount derived as the MTList gross total minus the MTList VAT total.
    ''' </summary>
    Public ReadOnly Property WayBillSumInWordsAMD As String
        Get
            Return (WayBillTotalSumWithVAT - WayBillTotalVATSumm).STOC(Resources.Resources.Dram, Resources.Resources.Luma, True, True)
        End Get
    End Property

    Public ReadOnly Property WayBillSumWithVATInWordsAMD As String
        Get
            ' Gross waybill amount over MTList rows only, spelled out with the same STOC arguments
            ' as the other amount-in-words properties.
            Return WayBillTotalSumWithVAT.STOC(Resources.Resources.Dram, Resources.Resources.Luma, True, True)
        End Get
    End Property


    ''' <summary>
    ''' Compares trimmed codes on both sides and returns the trimmed caption of the first match, or
    ''' an empty string when nothing matches.
    ''' </summary>
    Private Function GetShippingType(Code As String) As String
        Dim ApplicationState As String = String.Empty
        Dim SearchResultList = mShippingTypes.Where(Function(Row) Row.Code.Trim = Code.Trim)
        If Not SearchResultList.Count = 0 Then
            ApplicationState = SearchResultList.ElementAtOrDefault(0).Caption.Trim
        End If
        Return ApplicationState
    End Function

    ''' <summary>
    ''' Same lookup pattern as GetShippingType, applied to the shipping-cost types list.
    ''' </summary>
    Private Function GetShippingCostType(Code As String) As String
        Dim ApplicationState As String = String.Empty
        Dim SearchResultList = mShippingCostTypes.Where(Function(Row) Row.Code.Trim = Code.Trim)
        If Not SearchResultList.Count = 0 Then
            ApplicationState = SearchResultList.ElementAtOrDefault(0).Caption.Trim
        End If
        Return ApplicationState
    End Function

    ''' <summary>
    ''' Same lookup pattern, applied to the transport types list; the caller passes a code it has
    ''' already trimmed.
    ''' </summary>
    Private Function GetTransportType(Code As String) As String
        Dim ApplicationState As String = String.Empty
        Dim SearchResultList = mTransportTypes.Where(Function(Row) Row.Code.Trim = Code.Trim)
        If Not SearchResultList.Count = 0 Then
            ApplicationState = SearchResultList.ElementAtOrDefault(0).Caption.Trim
        End If
        Return ApplicationState
    End Function

End Class
