' Builds a print model of a retail invoice from an MTInvoiceRetail document and a
' BusinessObjectsServer, all in the constructor. Header strings are copied and trimmed, storage,
' buyer and analytic captions are resolved through the server's caches, and the payable text gets
' a VAT note when the VAT condition holds. ItemList then gets one numbered row per document line,
' and the totals are computed afterwards because TotalSumm is the sum of the finished row sums.
' The sum-in-words properties read Summ, which is the document total rather than the item total.
Imports QuataVik.Accountant.BusinessObjects.PrintUtils

Public Class MTInvoiceRetailPrint
    Implements IAnalyticable
#Region " Properties "

    ''' <summary>
    ''' These are created by their initializers so the constructor can assign their members
    ''' directly; Storage is replaced by the cached row when the lookup succeeds.
    ''' </summary>
    Public Property Supplier As New PrintUtils.InvRetailSupplierInfo
    Public Property Storage As New Directories.StoragesRow
    Public Property Buyer As New PrintUtils.InvRetailBuyerInfo

    Public Property DocNum As String = String.Empty
    Public Property DocDate As String = String.Empty
    Public Property DocDateToSymbol As String = String.Empty
    Public Property UserDescription As String = String.Empty
    Public Property Comment As String = String.Empty
    ''' <summary>
    ''' Has no default and is set only at the end of the constructor, after ItemList is filled.
    ''' </summary>
    Public Property TotalSumm As String
    Public Property Summ As Decimal = Decimal.Zero
    Public Property DocumentsTotalLabel As String = String.Empty
    Public Property Payer As String = String.Empty

    ''' <summary>
    ''' Ανάλυση 1
    ''' </summary>
    Public Property AnalyticGroup1Code As String = String.Empty Implements IAnalyticable.AnalyticGroup1Code

    ''' <summary>
    ''' Ανάλυση 1 - Անվանում
    ''' </summary>
    Public Property AnalyticGroup1Caption As String = String.Empty Implements IAnalyticable.AnalyticGroup1Caption

    ''' <summary>
    ''' Ανάλυση 2
    ''' </summary>
    Public Property AnalyticGroup2Code As String = String.Empty Implements IAnalyticable.AnalyticGroup2Code

    ''' <summary>
    ''' Ανάλυση 2 - Անվանում
    ''' </summary>
    Public Property AnalyticGroup2Caption As String = String.Empty Implements IAnalyticable.AnalyticGroup2Caption

    ''' <summary>
    ''' Holds the rounded sum of the row sums and is used only to build TotalSumm.
    ''' </summary>
    Private Property mTotalSumma As Decimal = Decimal.Zero
#End Region

    ''' <summary>
    ''' The document string fields are trimmed with Trim, so they must not be Nothing or a
    ''' NullReferenceException is thrown.
    ''' </summary>
    Public Sub New(Doc As MTInvoiceRetail, BOS As BusinessObjectsServer)

        Dim d = Doc
        DocNum = d.DocNum.Trim
        AnalyticGroup1Code = d.AnalyticGroup1
        AnalyticGroup2Code = d.AnalyticGroup2
        AnalyticGroup1Caption = Utils.GetAnalyticCaptionByCode(BOS, d.AnalyticGroup1, True)
        AnalyticGroup2Caption = Utils.GetAnalyticCaptionByCode(BOS, d.AnalyticGroup2, False)

        ' When the document date equals its default value, both date strings stay empty.
        If d.DocDate <> Nothing Then
            DocDate = d.DocDate.FormatDDMMYY()
            DocDateToSymbol = d.DocDate.DateToSymbol(False)
        End If

        Comment = d.Comment.Trim
        UserDescription = BOS.ConnectionManager.UserDescription

        If Not String.IsNullOrWhiteSpace(d.Storage) Then
            ' The trimmed code is stored first so that the printed storage still carries its code
            ' if the cache lookup returns Nothing.
            Storage.Code = d.Storage.Trim

            Dim nStorage = BOS.Cache.Storages.GetStorageByCode(Storage.Code, True)
            If nStorage IsNot Nothing Then
                Storage = nStorage
            End If
        End If

        '---------------- Գումարի տառերով տրվող տեղեկատվությունը (Վճարման ենթակա գումարը)  ---------------- 
        Payer = String.Format("{0:#,##0.00}  {1} ", d.Summ, Resources.Resources.Dram)

        ' The VAT note applies when VATType is "1", or "2" on an InvoiceForPayDoc; the same test
        ' is repeated for TotalSumm and must stay in step with it.
        If d.VATType.Trim = "1" OrElse (Doc.DocType = DocumentType.InvoiceForPayDoc AndAlso d.VATType.Trim = "2") Then
            Dim vatpercent As Decimal
            If SettingsHelper.Localization = Localizations.Armenia Then
                vatpercent = BOS.Params.VATIncluded
            Else
                vatpercent = BOS.Params.VAT
                ' This converts an added-on rate to the share contained in a gross amount; for
                ' example, VAT 20 gives 20 / 120 * 100 = 16.666…, rounded to 16.67.
                vatpercent = (vatpercent / (100 + vatpercent)) * 100
                vatpercent = vatpercent.RoundAs(2)
            End If

            ' The vbCr splits the label into two lines, matching the two-line TotalSumm built
            ' under the same condition.
            DocumentsTotalLabel = QuataVik.Core.Resources.DocumentsInvoiceItogo & vbCr & QuataVik.Core.Resources.CostWithInVAT
            Payer += String.Format("  ({0}  {1}%  -  {2:#,##0.00}  {3})", QuataVik.Core.Resources.CostWithInVAT, vatpercent, d.SummVAT, Resources.Resources.Dram)
        Else
            DocumentsTotalLabel = QuataVik.Core.Resources.DocumentsInvoiceItogo
        End If
        '----------------------------------------------------------------------------------------------------

        Supplier.Name = BOS.CoreParams.CompanyName
        Supplier.Address = BOS.Params.CompanyAddress
        Supplier.SettlementAccount = d.SupplierSettlAcc.Trim
        Supplier.Bank = BOS.CS.GetBankCaptionBySettlementAccount(d.SupplierSettlAcc.Trim, Supplier.BankCode)
        Supplier.TaxPayerID = BOS.Params.TaxCode
        Supplier.Name_TaxPayerID = String.Format("{0} ({1})", Supplier.Name, Supplier.TaxPayerID)
        Supplier.ManagerName = d.SupplierMngName.Trim
        Supplier.ManagerPost = d.SupplierMngPost.Trim
        Supplier.ChiefAccountantPost = d.SupplierChiefAccPost.Trim
        Supplier.ChiefAccountantFIO = d.SupplierChiefAccName.Trim
        Supplier.PhoneNumber = BOS.Params.Phone

        Buyer.Code = d.BuyerCode
        Buyer.Name = d.BuyerName.Trim

        If Not String.IsNullOrWhiteSpace(d.BuyerCode) Then
            Dim partner As Directories.PartnersCacheRow = Nothing

            ' A PartnerID of -1 makes the lookup go by buyer code; any other value looks up by ID.
            If d.PartnerID = -1 Then
                partner = BOS.Cache.Partners.GetPartnerByCode(d.BuyerCode, True)
            Else
                partner = BOS.Cache.Partners.GetPartnerByID(d.PartnerID, True)
            End If

            If partner IsNot Nothing Then
                ' Falls back to the short caption when the full caption is blank.
                Buyer.FullName = If(String.IsNullOrWhiteSpace(partner.FullCaption), partner.Caption, partner.FullCaption)
                Buyer.Group = partner.Type
                Buyer.PhoneNumber = partner.Phone
            End If
        Else
            ' Without a buyer code the document's buyer name is used, and Group and PhoneNumber
            ' keep their defaults.
            Buyer.FullName = Buyer.Name
        End If

        Buyer.Address = d.BuyerLegalAddress
        Buyer.BusinessAddresses = d.BuyerBusinessAddress.Trim
        Buyer.StateRegNumber = d.BuyerStateRegNum.Trim
        Buyer.TaxPayerID = d.BuyerTaxCode.Trim
        Buyer.SettlementAccount = d.BuyerSettlAcc
        Buyer.Bank = BOS.CS.GetBankCaptionBySettlementAccount(d.BuyerSettlAcc, Buyer.BankCode)
        Buyer.ManagerName = d.BuyerMngName.Trim
        Buyer.ManagerPost = d.BuyerMngPost.Trim
        Buyer.ChiefAccountantPost = d.BuyerChiefAccPost.Trim
        Buyer.ChiefAccountantFIO = d.BuyerChiefAccName.Trim
        Buyer.Contract = d.Contract

        ' ContractDate stays at its default when the document has no contract date.
        If d.ContractDate.HasValue Then
            Buyer.ContractDate = d.ContractDate.FormatDDMMYY
        End If

        ' Rows are numbered from 1 in MTList order.
        Dim recordNum = 1
        For Each r In Doc.MTList
            Dim newItem = ItemList.AddNew
            newItem.RowNumber = recordNum
            newItem.Code = r.ItemCode
            newItem.FullNameDir = r.FullName
            newItem.NameDir = r.ShortName
            newItem.Name = r.ItemName
            newItem.Quantity = r.Quantity

            ' Only items whose type is "1" get a description from the materials cache.
            If r.ItemType = CStr(1) Then
                Dim nMat = BOS.Cache.Materials.GetMaterialByCode(r.ItemCode, True)
                If nMat IsNot Nothing Then
                    newItem.Description = nMat.Description
                End If
            End If

            newItem.UnitBrief = r.UnitBrief
            newItem.InitialPrice = r.InitPrice
            ' InitialSum keeps four decimals, while Summ below is rounded to two; for example,
            ' price 10.1234 × quantity 3 = 30.3702, which gives Summ 30.37.
            newItem.InitialSum = (newItem.InitialPrice * newItem.Quantity).RoundAs(4)

            newItem.Price = r.Price.RoundAs(4)
            newItem.Summ = (newItem.Price * newItem.Quantity).RoundAs(2)
            newItem.DiscountPercent = r.Discount

            recordNum += 1
            newItem = Nothing
        Next

        ' Summ comes from the document, while mTotalSumma adds the already rounded row sums, so
        ' the two can differ by rounding.
        Summ = Doc.Summ.RoundAs(2)
        mTotalSumma = Me.ItemList.Sum(Function(row) row.Summ).RoundAs(2)
        TotalSumm = mTotalSumma.CurrencyFormat
        If Doc.VATType.Trim = "1" OrElse (Doc.DocType = DocumentType.InvoiceForPayDoc AndAlso Doc.VATType.Trim = "2") Then
            ' The VAT amount goes on a second line, beside the second line of DocumentsTotalLabel.
            TotalSumm &= vbCr & Doc.SummVAT.RoundAs(2).CurrencyFormat
        End If
    End Sub

    Public ReadOnly Property SumInWordsAMD As String
        Get
            ' Spells out Summ with the dram and luma unit names; it differs from SumInWordsAMD_En
            ' only in its last argument.
            Return Summ.STOC(Resources.Resources.Dram, Resources.Resources.Luma, True, True)
        End Get
    End Property

    Public ReadOnly Property SumInWordsAMD_En As String
        Get
            Return Summ.STOC(Resources.Resources.Dram, Resources.Resources.Luma, True, False)
        End Get
    End Property
    ''' <summary>
    ''' Although it is declared last, its initializer runs before the constructor body, so
    ''' ItemList.AddNew in the loop works.
    ''' </summary>
    Public Property ItemList As New ComponentModel.BindingList(Of PrintUtils.MTInvoiceRetailGridRow)
End Class
