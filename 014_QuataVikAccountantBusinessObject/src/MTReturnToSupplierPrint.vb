' Builds a print-ready model of a return-to-supplier document from an MTReturnToSupplierGE and a
' BusinessObjectsServer, doing all the work in the constructor. The constructor first fills the
' company-side party (Supplier) from server parameters and the document's Buyer* fields. It then
' fills the counterparty (Buyer) from the document's Supplier* fields and the partner cache. Next
' it turns each material line into a grid row, splitting VAT and converting currency, and finally
' sums the rows into totals. SumInWords relies on Summ and mCurr, which the constructor sets.
Imports System.ComponentModel
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core
Imports QuataVik.Core.Directories
Imports QuataVik.Accountant.BusinessObjects.PrintUtils

Public Class MTReturnToSupplierPrint
    Implements IAnalyticable

#Region "Properties"

    Public Property Supplier As InvSupplierInfo
    Public Property Buyer As InvBuyerInfo
    Public Property DocNum As String = String.Empty
    Public Property DocDate As String = String.Empty
    Public Property DocDateToSymbol As String = String.Empty
    Public Property CurrencyCode As String = String.Empty
    Public Property Comment As String = String.Empty
    Public Property TotalDSumm As Decimal = Decimal.Zero
    ''' <summary>
    ''' Formatted text, not a number: the net total, followed by a VAT line after vbCr unless the
    ''' VAT type is "3".
    ''' </summary>
    Public Property TotalSumm As String = String.Empty
    Public Property TotalVATSumm As Decimal = Decimal.Zero
    Public Property TotalSumWithVAT As Decimal = Decimal.Zero
    ''' <summary>
    ''' The document total converted with the exchange rate; SumInWords spells out this value.
    ''' </summary>
    Public Property Summ As Decimal = Decimal.Zero
    Public Property DocumentsTotalLabel As String = String.Empty
    Public Property AnalyticGroup1Code As String = String.Empty Implements IAnalyticable.AnalyticGroup1Code
    Public Property AnalyticGroup1Caption As String = String.Empty Implements IAnalyticable.AnalyticGroup1Caption
    Public Property AnalyticGroup2Code As String = String.Empty Implements IAnalyticable.AnalyticGroup2Code
    Public Property AnalyticGroup2Caption As String = String.Empty Implements IAnalyticable.AnalyticGroup2Caption
    Public Property SuppDate As New DateSeparated

    Public Property ItemList As BindingList(Of MTReturnToSupplierGridRow)

    ''' <summary>
    ''' Looked up from the cache by the document currency code in the constructor; SumInWords reads
    ''' its unit and cent names.
    ''' </summary>
    Private mCurr As CurrencyRow
    ''' <summary>
    ''' Set only for VAT types "1" and "2"; for any other type it stays zero, so rows get a zero
    ''' percent.
    ''' </summary>
    Private Property mVATPercent As Decimal = Decimal.Zero               'Փաստաթղթի ԱԱՀ-ի տոկոսադրույքը

#End Region

    Public Sub New(Doc As MTReturnToSupplierGE, BOS As BusinessObjectsServer)
        Dim IndexNo As Integer
        Dim NewRow As MTReturnToSupplierGridRow
        Dim mExchangeRateBase As Decimal            'Փաստաթղթի արժույթի կուրսը դեպի դրամը
        Dim mExchangeRateStr As Decimal             'Փաստաթղթի արժույթի կուրսը դեպի AMD
        Dim mVATSum As Decimal
        Dim mVATType As String = String.Empty
        Dim tmpStr As String

        ItemList = New BindingList(Of MTReturnToSupplierGridRow)
        Supplier = New InvSupplierInfo
        Buyer = New InvBuyerInfo

        With Doc
            Supplier.TaxCodeSeparated = New TaxCodeSeparatedClass(BOS.Params.TaxCode)

            ' Every amount is converted as value * CurrExChngRate / CurrExChngBase, e.g. 10.00 at
            ' rate 400 and base 1 gives 4000.00. The base must be nonzero, since Decimal division
            ' by zero throws.
            mExchangeRateBase = .CurrExChngBase
            mExchangeRateStr = .CurrExChngRate

            DocNum = .DocNum.Trim
            AnalyticGroup1Code = .AnalyticGroup1
            AnalyticGroup2Code = .AnalyticGroup2
            AnalyticGroup1Caption = Utils.GetAnalyticCaptionByCode(BOS, .AnalyticGroup1, True)
            AnalyticGroup2Caption = Utils.GetAnalyticCaptionByCode(BOS, .AnalyticGroup2, False)
            ' Date.MinValue marks a missing date; DocDate and DocDateToSymbol then stay empty, and
            ' SuppDate stays unsplit.
            If (.DocDate <> Date.MinValue) Then
                DocDate = .DocDate.FormatDDMMYY
                SuppDate.DoSeparateDate(.DocDate)
                DocDateToSymbol = .DocDate.DateToSymbol(False, True)
            End If
            CurrencyCode = .CurrCode
            mCurr = BOS.Cache.Currencies.GetCurrencyByCode(.CurrCode, True)
            Comment = .Comment.Trim

            mVATType = .VATType.Trim
            ' Type "1" uses the plain rate. Type "2" means amounts already include VAT. Outside
            ' Armenia the included share is derived from the plain rate, e.g. 20 gives 20 / 120 *
            ' 100 = 16.67.
            Select Case mVATType
                Case "1"
                    mVATPercent = BOS.Params.VAT
                Case "2"
                    If SettingsHelper.Localization = Localizations.Armenia Then
                        mVATPercent = BOS.Params.VATIncluded
                    Else
                        mVATPercent = BOS.Params.VAT
                        mVATPercent = ((mVATPercent / (100 + mVATPercent)) * 100).RoundAs(2)
                    End If
            End Select
            ' The label's lines line up with TotalSumm: type "3" shows only the total, type "4"
            ' shows a 0.00 VAT line, and every other type shows the configured VAT rate.
            Select Case mVATType
                Case "3"
                    DocumentsTotalLabel = Core.Resources.DocumentsInvoiceItogo
                Case "4"
                    DocumentsTotalLabel = Core.Resources.DocumentsInvoiceItogo & vbCr & String.Format("{0:F}", 0) & Core.Resources.DocumentsInvoiceVAT
                Case Else
                    DocumentsTotalLabel = Core.Resources.DocumentsInvoiceItogo & vbCr & String.Format("{0:F}", BOS.Params.VAT) & Core.Resources.DocumentsInvoiceVAT
            End Select

            Supplier.Name = BOS.CoreParams.CompanyName
            Supplier.Address = BOS.Params.CompanyAddress
            ' LegalAddresses is copied before Address may be rewritten below as two lines.
            Supplier.LegalAddresses = Supplier.Address
            Supplier.BusinessAddresses = .BuyerBusinessAddress
            ' Falls back to the company business address when the document gives none.
            tmpStr = IIf(String.IsNullOrWhiteSpace(.BuyerBusinessAddress), BOS.Params.CompanyBusAddr, .BuyerBusinessAddress.Trim).ToString
            ' A single address label is used when there is no separate business address or it
            ' equals the legal one. Otherwise the label and the address both get two lines joined
            ' by vbCr.
            If String.IsNullOrWhiteSpace(tmpStr) OrElse tmpStr = BOS.Params.CompanyAddress Then
                Supplier.AddressLabel = Core.Resources.Address
                Supplier.Address = BOS.Params.CompanyAddress
            Else
                Supplier.AddressLabel = Core.Resources.LegalAddresses & vbCr & Core.Resources.BusinessAddresses
                Supplier.Address = BOS.Params.CompanyAddress & vbCr & tmpStr.Trim()
            End If
            Supplier.SettlementAccount = .BuyerSettlAcc.Trim
            Supplier.Bank = BOS.CS.GetBankCaptionBySettlementAccount(.BuyerSettlAcc.Trim, Supplier.BankCode)
            Supplier.TaxPayerID = BOS.Params.TaxCode
            Supplier.ManagerName = .BuyerMngName.Trim
            Supplier.ManagerPost = .BuyerMngPost.Trim
            Supplier.ChiefAccountantPost = .BuyerChiefAccPost.Trim
            Supplier.ChiefAccountantFIO = .BuyerChiefAccName.Trim
            Supplier.PhoneNumber = BOS.Params.Phone

            Buyer.Code = .PartnerCode

            ' TaxCodeSeparated is built even for a blank tax code; the registration number and its
            ' label are set only when one exists.
            Buyer.TaxCodeSeparated = New TaxCodeSeparatedClass(.SupplierTaxCode)
            If Not String.IsNullOrWhiteSpace(.SupplierTaxCode) Then
                Buyer.TaxCodeStateRegNum = .SupplierTaxCode
                Buyer.TaxCodeStateRegNumLabel = Core.Resources.OptionsTaxCode
            End If

            Buyer.Name = .SupplierName.Trim
            If Not String.IsNullOrWhiteSpace(.PartnerCode) Then
                Dim partner As PartnersCacheRow = Nothing
                ' A PartnerID of -1 means no ID is stored, so the partner is found by code. If no
                ' partner is found, FullName, Group and PhoneNumber stay unset.
                If .PartnerID = -1 Then
                    partner = BOS.Cache.Partners.GetPartnerByCode(.PartnerCode, True)
                Else
                    partner = BOS.Cache.Partners.GetPartnerByID(.PartnerID, True)
                End If
                If partner IsNot Nothing Then
                    Buyer.FullName = If(String.IsNullOrWhiteSpace(partner.FullCaption), partner.Caption, partner.FullCaption)
                    Buyer.Group = partner.Type
                    Buyer.PhoneNumber = partner.Phone
                End If
            Else
                Buyer.FullName = Buyer.Name
            End If
            Buyer.LegalAddresses = .SupplierLegalAddress.Trim
            Buyer.BusinessAddresses = .SupplierBusinessAddress.Trim
            ' Same rule as for the company side, but the trimmed business and legal addresses are
            ' compared.
            If String.IsNullOrWhiteSpace(.SupplierBusinessAddress) OrElse
                    .SupplierBusinessAddress.Trim = .SupplierLegalAddress.Trim Then
                Buyer.AddressLabel = Core.Resources.Address
                Buyer.Address = .SupplierLegalAddress.Trim
            Else
                Buyer.AddressLabel = Core.Resources.LegalAddresses & vbCr & Core.Resources.BusinessAddresses
                Buyer.Address = .SupplierLegalAddress.Trim & vbCr & .SupplierBusinessAddress.Trim
            End If
            Buyer.SettlementAccount = .SupplierSettlAcc
            Buyer.Bank = BOS.CS.GetBankCaptionBySettlementAccount(.SupplierSettlAcc, Buyer.BankCode)
            Buyer.ManagerName = .SupplierMngName.Trim
            Buyer.ManagerPost = .SupplierMngPost.Trim
            Buyer.ChiefAccountantPost = .SupplierChiefAccPost.Trim
            Buyer.ChiefAccountantFIO = .SupplierChiefAccName.Trim
            IndexNo = 1
            For Each doc_detail In Doc.MTList
                ' AddNew creates the row and appends it to ItemList; rows are numbered from 1 in
                ' MTList order.
                NewRow = ItemList.AddNew
                With NewRow
                    .RowNumber = IndexNo
                    .Code = doc_detail.MTCode
                    .FullName = doc_detail.FullName
                    .Name = doc_detail.MTName
                    .Quantity = doc_detail.Quantity
                    .UnitBrief = doc_detail.UnitBrief
                    ' A line marked VAT gets the document-wide rate, whatever its own amounts are.
                    If doc_detail.VAT Then
                        .VATPercent = mVATPercent
                    Else
                        .VATPercent = Decimal.Zero
                    End If
                    ' Starts as the converted line amount. In the else branch below, VAT is then
                    ' added on top.
                    .SumWithVAT = ((doc_detail.Summa * mExchangeRateStr) / mExchangeRateBase).RoundAs(2)
                    ' For type "2" the line amount already includes VAT, so VAT is taken out. For
                    ' example, Summa 120 with a calculated VAT of 20 at rate 1/1 gives SumVAT 20,
                    ' Summ 100 and SumWithVAT 120. Rows without VAT keep the default SumVAT.
                    If mVATType = "2" Then
                        If doc_detail.VAT Then
                            mVATSum = BOS.CS.CalcVATAmountByType(doc_detail.Summa, mVATType, 2)
                            .SumVAT = ((mVATSum * mExchangeRateStr) / mExchangeRateBase).RoundAs(2)
                            ' The net is subtracted in the document currency before conversion and
                            ' rounding, so Summ + SumVAT can differ from SumWithVAT by a cent.
                            .Summ = ((doc_detail.Summa - mVATSum) * mExchangeRateStr / mExchangeRateBase).RoundAs(2)
                        Else
                            .Summ = .SumWithVAT
                        End If
                    Else
                        .Summ = .SumWithVAT
                        ' For other types the line amount is net. For example, Summa 100 with a
                        ' VAT of 20 gives Summ 100, SumVAT 20 and SumWithVAT 120.
                        If doc_detail.VAT Then
                            .SumVAT = ((BOS.CS.CalcVATAmountByType(doc_detail.Summa, mVATType, 2) * mExchangeRateStr) / mExchangeRateBase).RoundAs(2)
                            .SumWithVAT += .SumVAT
                        End If
                    End If
                    ' Zero quantity leaves Price at its default. Otherwise Price is the net unit
                    ' price to four places, e.g. 100 / 3 = 33.3333.
                    If .Quantity <> Decimal.Zero Then
                        .Price = (.Summ / .Quantity).RoundAs(4)
                    End If
                    IndexNo += 1
                End With
            Next doc_detail
            ' Taken from the document total, not from the rows, so it may differ from TotalDSumm
            ' after rounding.
            Me.Summ = ((Doc.Summ * mExchangeRateStr) / mExchangeRateBase).RoundAs(2)
            ' Sums the already-rounded row values.
            TotalDSumm = ItemList.Sum(Function(row) row.Summ).RoundAs(2)
            TotalVATSumm = ItemList.Sum(Function(row) row.SumVAT).RoundAs(2)
            TotalSumWithVAT = ItemList.Sum(Function(row) row.SumWithVAT).RoundAs(2)
            TotalSumm = TotalDSumm.CurrencyFormat(16, 2)
            ' The VAT line comes from the document's own VAT total, converted, not from
            ' TotalVATSumm.
            If mVATType <> "3" Then
                TotalSumm = TotalSumm & vbCr & ((Doc.SummVAT * mExchangeRateStr) / mExchangeRateBase).RoundAs(2).CurrencyFormat(16, 2)
            End If
        End With
    End Sub

    Public ReadOnly Property SumInWords As String
        Get
            ' Uses the currency's unit and cent names, so it depends on the constructor's cache
            ' lookup having found the currency.
            Return Summ.STOC(mCurr.UnitName, mCurr.CentName, True, True)
        End Get
    End Property

End Class
