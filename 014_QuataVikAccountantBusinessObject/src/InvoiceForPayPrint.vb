' Builds a print-ready snapshot of a pay invoice. The constructor reads an InvoiceForPay document
' once, together with the BusinessObjectsServer's parameters, caches and bank lookup, and fills
' the supplier, buyer, storage, header text and item rows as plain strings and numbers. Labels and
' values for addresses, tax codes and VAT are joined with vbCr, so that one label cell and one
' value cell can each show two lines. Item rows are added to ItemList in document order, and the
' totals are then derived from them. The amount-in-words properties read Summ, which the
' constructor sets at its end.
Imports System.ComponentModel
Imports QuataVik.Core

Public Class InvoiceForPayPrint

#Region "Properties"

    Public Property Supplier As QuataVik.Accountant.BusinessObjects.PrintUtils.InvSupplierInfo
    Public Property Storage As QuataVik.Accountant.BusinessObjects.Directories.StoragesRow
    Public Property Buyer As QuataVik.Accountant.BusinessObjects.PrintUtils.InvBuyerInfo
    Public Property DocNum As String = ""
    Public Property DocDate As String = ""
    Public Property DocDateToSymbol As String = ""
    Public Property UserDescription As String = ""
    Public Property Comment As String = ""
    Public Property TotalSumm As String 'Ordervi hamar
    Public Property Summ As Decimal = 0.00
    Public Property DocumentsTotalLabel As String = ""
    Public Property Payer As String = ""
    ''' <summary>
    ''' Holds the rounded sum of the item rows' Summ values and serves only as the source for the
    ''' formatted TotalSumm.
    ''' </summary>
    Private Property mTotalSumma As Decimal = 0

    Public Property ItemList As BindingList(Of Accountant.BusinessObjects.PrintUtils.MTInvoiceRetailGridRow) = New BindingList(Of Accountant.BusinessObjects.PrintUtils.MTInvoiceRetailGridRow)


#End Region

    Public Sub New(Doc As InvoiceForPay, BOS As BusinessObjectsServer)
        Supplier = New PrintUtils.InvSupplierInfo
        Buyer = New PrintUtils.InvBuyerInfo
        Storage = New Directories.StoragesRow

        With Doc
            Supplier.TaxCodeSeparated = New Accountant.BusinessObjects.PrintUtils.TaxCodeSeparatedClass(BOS.Params.TaxCode)

            ''Label 100
            DocNum = .DocNum.Trim()
            ' Date.MinValue marks an unset date, in which case DocDate and DocDateToSymbol keep
            ' their empty-string defaults.
            If .DocDate <> Date.MinValue Then
                DocDate = .DocDate.FormatDDMMYY
                DocDateToSymbol = .DocDate.DateToSymbol(False, True)

            End If
            Comment = .Comment.Trim()
            UserDescription = BOS.ConnectionManager.UserDescription
            If Not String.IsNullOrWhiteSpace(.Storage) Then
                Storage.Code = .Storage.Trim()
                ' Storage starts as a new row holding only the trimmed code. A row found in the
                ' cache replaces that object entirely; otherwise the printout has just the code.
                Dim _tmpStorage = BOS.Cache.Storages.GetStorageByCode(Storage.Code, True)
                If _tmpStorage IsNot Nothing Then Storage = _tmpStorage
            End If

            'Label 102
            Payer = String.Format("{0:#,##0.00}  {1} ", .Summ, Accountant.BusinessObjects.Resources.Resources.Dram)

            'Label 300
            Dim _vat As Decimal
            ' VAT text is added when VATType is "1", or when it is "2" on an InvoiceForPayDoc. The
            ' total cell below uses the same kind of test, so the two should be changed together.
            If .VATType.Trim() = "1" OrElse
               (Doc.DocType = DocumentType.InvoiceForPayDoc AndAlso .VATType.Trim() = "2") Then

                If SettingsHelper.Localization = Localizations.Armenia Then

                    ' Under Armenian localization the rate parameter that already expresses
                    ' included VAT is printed as it is.
                    _vat = BOS.Params.VATIncluded
                Else
                    ' Elsewhere the printed rate is the VAT share of a gross amount. For example,
                    ' VAT = 20 gives 20 / 120 * 100 = 16.666..., rounded to 16.67.
                    _vat = BOS.Params.VAT
                    _vat = (_vat / (100 + _vat)) * 100
                    _vat = DecimalExtension.RoundAs(_vat, 2)
                End If

                DocumentsTotalLabel = $"{QuataVik.Core.Resources.DocumentsInvoiceItogo}{vbCr}{QuataVik.Core.Resources.CostWithInVAT}"

                Payer += $"  ({QuataVik.Core.Resources.CostWithInVAT}  {_vat}%  -  {.SummVAT:#,##0.00}  {Accountant.BusinessObjects.Resources.Resources.Dram})"
            Else
                DocumentsTotalLabel = QuataVik.Core.Resources.DocumentsInvoiceItogo
            End If

            Supplier.Name = BOS.CoreParams.CompanyName
            Supplier.Address = BOS.Params.CompanyAddress
            Supplier.LegalAddresses = Supplier.Address
            Supplier.BusinessAddresses = .SupplierBusinessAddress

            'Label 111
            Dim _supplierBusAddr = IIf(String.IsNullOrWhiteSpace(.SupplierBusinessAddress),
                                       BOS.Params.CompanyBusAddr, .SupplierBusinessAddress.Trim()).ToString

            ' The business address falls back to the company parameter when the document has none.
            ' If it is still empty or equals the legal address, a single Address line is printed;
            ' otherwise the label and the value each stack the legal and the business address with
            ' vbCr.
            If String.IsNullOrWhiteSpace(_supplierBusAddr) OrElse
               _supplierBusAddr = BOS.Params.CompanyAddress Then

                Supplier.AddressLabel = QuataVik.Core.Resources.Address
                Supplier.Address = BOS.Params.CompanyAddress
            Else

                Supplier.AddressLabel = $"{QuataVik.Core.Resources.LegalAddresses}{vbCr}{QuataVik.Core.Resources.BusinessAddresses}"
                Supplier.Address = $"{BOS.Params.CompanyAddress}{vbCr}{_supplierBusAddr.Trim()}"
            End If

            Supplier.SettlementAccount = .SupplierSettlAcc.Trim()
            ' Supplier.BankCode is passed to the lookup, and the returned caption is what ends up
            ' in Bank.
            Supplier.Bank = BOS.CS.GetBankCaptionBySettlementAccount(.SupplierSettlAcc.Trim(), Supplier.BankCode)
            Supplier.PhoneNumber = BOS.Params.Phone
            Supplier.TaxPayerID = BOS.Params.TaxCode
            Supplier.Name_TaxPayerID = $"{Supplier.Name} ({Supplier.TaxPayerID})"
            Supplier.ManagerName = .SupplierMngName.Trim()
            Supplier.ManagerPost = .SupplierMngPost.Trim()
            Supplier.ChiefAccountantPost = .SupplierChiefAccPost.Trim()
            Supplier.ChiefAccountantFIO = .SupplierChiefAccName.Trim()

            'InVoice to
            Buyer.Code = .BuyerCode
            Buyer.TaxCodeSeparated = New Accountant.BusinessObjects.PrintUtils.TaxCodeSeparatedClass(.BuyerTaxCode)
            ' When a state registration number exists, both values and both labels are stacked
            ' with vbCr. With only a tax code, one line is printed. With neither, these fields
            ' stay unset.
            If Not String.IsNullOrWhiteSpace(.BuyerStateRegNum) Then
                Buyer.TaxCodeStateRegNum = $"{.BuyerTaxCode}{vbCr}{.BuyerStateRegNum}"
                Buyer.TaxCodeStateRegNumLabel = $"{QuataVik.Core.Resources.OptionsTaxCode}{vbCr}{QuataVik.Core.Resources.OptionsStateRegister}"

            ElseIf Not String.IsNullOrWhiteSpace(.BuyerTaxCode) Then
                Buyer.TaxCodeStateRegNum = .BuyerTaxCode
                Buyer.TaxCodeStateRegNumLabel = QuataVik.Core.Resources.OptionsTaxCode
            End If
            Buyer.Name = .BuyerName.Trim()
            If Not String.IsNullOrWhiteSpace(.BuyerCode) Then
                Dim Partner As Directories.PartnersCacheRow = Nothing
                ' A PartnerID of -1 sends the lookup through the buyer code instead of the ID. If
                ' no partner is found, FullName stays unset, because the fallback to Name applies
                ' only when there is no buyer code.
                If .PartnerID = -1 Then
                    Partner = BOS.Cache.Partners.GetPartnerByCode(.BuyerCode, True)
                Else
                    Partner = BOS.Cache.Partners.GetPartnerByID(.PartnerID, True)
                End If
                If Partner IsNot Nothing Then
                    Buyer.FullName = If(String.IsNullOrWhiteSpace(Partner.FullCaption), Partner.Caption, Partner.FullCaption)
                    Buyer.Group = Partner.Type
                    Buyer.PhoneNumber = Partner.Phone
                End If
            Else
                Buyer.FullName = Buyer.Name
            End If
            Buyer.Address = .BuyerLegalAddress.Trim()
            Buyer.LegalAddresses = .BuyerLegalAddress.Trim()
            Buyer.BusinessAddresses = .BuyerBusinessAddress.Trim()
            Buyer.StateRegNumber = .BuyerStateRegNum.Trim()
            ' Uses the same rule as the supplier: a single address line unless a business address
            ' exists and differs from the legal one.
            If String.IsNullOrWhiteSpace(.BuyerBusinessAddress) OrElse .BuyerBusinessAddress.Trim() = .BuyerLegalAddress.Trim() Then
                    Buyer.AddressLabel = QuataVik.Core.Resources.Address
                    Buyer.Address = .BuyerLegalAddress.Trim()

            Else
                    Buyer.AddressLabel = $"{QuataVik.Core.Resources.LegalAddresses}{vbCr}{QuataVik.Core.Resources.BusinessAddresses}"
                    Buyer.Address = $"{.BuyerLegalAddress.Trim()}{vbCr}{.BuyerBusinessAddress.Trim()}"
            End If
            Buyer.TaxPayerID = .BuyerTaxCode.Trim()
            Buyer.SettlementAccount = .BuyerSettlAcc
            Buyer.Bank = BOS.CS.GetBankCaptionBySettlementAccount(.BuyerSettlAcc, Buyer.BankCode)
            Buyer.ManagerName = .BuyerMngName.Trim()
            Buyer.ManagerPost = .BuyerMngPost.Trim()
            Buyer.ChiefAccountantPost = .BuyerChiefAccPost.Trim()
            Buyer.ChiefAccountantFIO = .BuyerChiefAccName.Trim()
            Buyer.Contract = .Contract
            ' A missing contract date leaves Buyer.ContractDate unset instead of formatting an
            ' empty value.
            If .ContractDate IsNot Nothing Then
                Buyer.ContractDate = .ContractDate.FormatDDMMYY
            End If

        End With

        ' Row numbers start at 1 and follow the order of Doc.MTList.
        Dim _n As Integer = 1
        For Each _itm In Doc.MTList
            ' AddNew creates the row and appends it to ItemList in one step, so the row is filled
            ' in place.
            Dim ItemListRow As PrintUtils.MTInvoiceRetailGridRow = ItemList.AddNew()
            ItemListRow.RowNumber = _n
            ItemListRow.Code = _itm.ItemCode
            ItemListRow.FullNameDir = _itm.FullName
            ItemListRow.NameDir = _itm.ShortName
            ItemListRow.Name = _itm.ItemName
            ' A description is looked up in the materials cache only for items of type "1"; all
            ' other rows leave it empty.
            If _itm.ItemType = "1" Then
                Dim _material = BOS.Cache.Materials.GetMaterialByCode(_itm.ItemCode, True)
                If _material IsNot Nothing Then
                    ItemListRow.Description = _material.Description
                End If
            End If

            ItemListRow.Quantity = _itm.Quantity
            ItemListRow.UnitBrief = _itm.UnitBrief
            ItemListRow.InitialPrice = _itm.InitPrice
            ' InitialSum keeps 4 decimals. Summ is rounded to 2 from the price already rounded to
            ' 4: a price of 10.12346 becomes 10.1235, and with quantity 3 gives 30.3705, printed
            ' as 30.37.
            ItemListRow.InitialSum = DecimalExtension.RoundAs((ItemListRow.InitialPrice * ItemListRow.Quantity), 4)
            ItemListRow.Price = DecimalExtension.RoundAs(_itm.Price, 4)
            ItemListRow.Summ = DecimalExtension.RoundAs((ItemListRow.Price * ItemListRow.Quantity), 2)
            ItemListRow.DiscountPercent = _itm.Discount
            _n += 1

        Next

        With Doc
            ' Summ is the document's own total rounded to 2 and feeds the words properties.
            ' TotalSumm is built separately from the rows' Summ values.
            Summ = DecimalExtension.RoundAs(Doc.Summ, 2)
            mTotalSumma = DecimalExtension.RoundAs(ItemList.Sum(Function(row As PrintUtils.MTInvoiceRetailGridRow) row.Summ), 2)
            TotalSumm = mTotalSumma.CurrencyFormat(16, 2)
            If Doc.VATType = "1" OrElse (Doc.DocType = DocumentType.InvoiceForPayDoc AndAlso .VATType = "2") Then
                ' When VAT applies, TotalSumm has two lines: the rows' total, then the document's
                ' VAT amount rounded to 2, each formatted by CurrencyFormat with 16 and 2.
                TotalSumm &= vbCr & CurrencyFormat(DecimalExtension.RoundAs(.SummVAT, 2), 16, 2)
            End If
        End With

    End Sub

    Public ReadOnly Property SumInWordsAMD As String
        Get
            ' STOC turns Summ into words using the Dram and Luma resources. This property and
            ' SumInWordsAMD_En differ only in the last Boolean argument.
            Return Summ.STOC(Resources.Resources.Dram, Resources.Resources.Luma, True, True)
        End Get
    End Property

    Public ReadOnly Property SumInWordsAMD_En As String
        Get
            Return Summ.STOC(Resources.Resources.Dram, Resources.Resources.Luma, True, False)
        End Get
    End Property

End Class
