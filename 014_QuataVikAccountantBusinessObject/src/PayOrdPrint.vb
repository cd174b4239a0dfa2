' Builds a print-ready view of a payment order from a PayOrd and a BusinessObjectsServer. The
' constructor copies the order's own fields, then fills partner names, currency captions and bank
' names and codes through the server's caches and services. The read-only SumIn properties then
' format the stored amounts with STOC, using the captions the constructor set. The IAnalyticable
' members carry both analytic group codes together with their looked-up captions.
Imports QuataVik.Accountant.BusinessObjects.PrintUtils
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports QuataVik.Core
Imports QuataVik.Core.Directories

Public Class PayOrdPrint
    Implements IAnalyticable

    Property PayerName As String = String.Empty
    Property PayerSettlAcc As String = String.Empty
    Property PayerBankCode As String = String.Empty
    Property PayerBankName As String = String.Empty
    Property PayerTaxCode As String = String.Empty
    Property ReceiverName As String = String.Empty
    Property PartnererFullName As String = String.Empty
    Property PartnererName As String = String.Empty
    Property ReceiverBankCode As String = String.Empty
    Property ReceiverBankName As String = String.Empty
    Property ReceiverSettlAcc As String = String.Empty
    Property ReceiverTaxCode As String = String.Empty
    Property PaymentAim As String = String.Empty
    Property SummAMD As Decimal = 0
    Property SummCUR As Decimal = 0
    Property CorrSyntAcc As String = String.Empty
    ''' <summary>
    ''' These default to a single space and keep it when the currency lookup in the constructor
    ''' finds no row. The two properties below start as Dram and Luma and are never reassigned.
    ''' </summary>
    Private Property CrCurrCodeUnitCaption As String = Space(1)
    Private Property CrCurrCodeCentCaption As String = Space(1)
    Private Property DbCurrCodeUnitCaption As String = Dram
    Private Property DbCurrCodeCentCaption As String = Luma
    Property CurrencyName As String = String.Empty
    Property CurrencyCode As String = String.Empty
    Property DocDate As String = String.Empty
    Property DocDateToSymbol As String = String.Empty
    Property Company As PrintUtils.CompanyRequisites

#Region "Implementation of IAnalyticable"
    Public Property AnalyticGroup1Code As String = String.Empty Implements IAnalyticable.AnalyticGroup1Code
    Public Property AnalyticGroup1Caption As String = String.Empty Implements IAnalyticable.AnalyticGroup1Caption
    Public Property AnalyticGroup2Code As String = String.Empty Implements IAnalyticable.AnalyticGroup2Code
    Public Property AnalyticGroup2Caption As String = String.Empty Implements IAnalyticable.AnalyticGroup2Caption
#End Region

    Public Property DocNum As String = String.Empty


    Public ReadOnly Property SumInWords As String
        Get
            ' This depends on the constructor having replaced the credit captions. The _En variant
            ' differs only in passing False as the last STOC argument.
            Return SummCUR.STOC(CrCurrCodeUnitCaption, CrCurrCodeCentCaption, True, True)
        End Get
    End Property

    Public ReadOnly Property SumInWordsAMD As String
        Get
            ' This always uses the fixed Dram and Luma captions, whatever currency the order has.
            Return SummAMD.STOC(DbCurrCodeUnitCaption, DbCurrCodeCentCaption, True, True)
        End Get
    End Property

    Public ReadOnly Property SumInWordsCur_En As String
        Get
            Return SummCUR.STOC(CrCurrCodeUnitCaption, CrCurrCodeCentCaption, True, False)
        End Get
    End Property
    Public ReadOnly Property SumInWordsAMD_En As String
        Get
            Return SummAMD.STOC(DbCurrCodeUnitCaption, DbCurrCodeCentCaption, True, False)
        End Get
    End Property

    Public Sub New(Doc As PayOrd,
           ByVal BOS As BusinessObjectsServer)
        With Doc
            ' Date.MinValue counts as no date, so both date strings stay empty rather than showing
            ' the minimum date.
            If .DocDate <> Date.MinValue Then
                DocDateToSymbol = .DocDate.DateToSymbol(False, True)
                DocDate = .DocDate.FormatDDMMYY
            End If

            SummCUR = .Summ
            SummAMD = .SummNCC
            PayerName = .PayerName
            PayerSettlAcc = .PayerSettlAcc
            PayerTaxCode = .PayerTaxCode
            AnalyticGroup1Code = .AnalyticGroup1
            AnalyticGroup2Code = .AnalyticGroup2
            ' The same lookup serves both groups. Group 1 passes True as the last argument and
            ' group 2 passes False.
            AnalyticGroup1Caption = Utils.GetAnalyticCaptionByCode(BOS, .AnalyticGroup1, True)
            AnalyticGroup2Caption = Utils.GetAnalyticCaptionByCode(BOS, .AnalyticGroup2, False)
            ReceiverName = .ReceiverName
            ReceiverSettlAcc = .ReceiverSettlAcc
            ReceiverTaxCode = .ReceiverTaxCode

            Dim data As CurrencyRow
            Dim bankCode As String

            ' Partner names are resolved only for a non-blank PartnerCode. A PartnerID of -1
            ' selects lookup by code, and any other ID is looked up directly. If no row is found,
            ' both names stay empty. The full name falls back to Caption when FullCaption is
            ' blank.
            If Not String.IsNullOrWhiteSpace(.PartnerCode) Then
                Dim row As Directories.PartnersCacheRow = Nothing
                If .PartnerID = -1 Then
                    row = BOS.Cache.Partners.GetPartnerByCode(.PartnerCode, True)
                Else
                    row = BOS.Cache.Partners.GetPartnerByID(.PartnerID, True)
                End If

                If row IsNot Nothing Then
                    PartnererFullName = If(String.IsNullOrWhiteSpace(row.FullCaption), row.Caption, row.FullCaption)
                    PartnererName = row.Caption
                End If
            End If

            PaymentAim = .PaymentAim
            DocNum = .DocNum

            ' If CurrCode has no cached row, CurrencyName and CurrencyCode stay empty and the
            ' words properties use blank captions.
            data = BOS.Cache.Currencies.GetCurrencyByCode(.CurrCode, True)
            If data IsNot Nothing Then
                CrCurrCodeUnitCaption = data.UnitName
                CrCurrCodeCentCaption = data.CentName
                CurrencyName = data.Caption
                CurrencyCode = data.Curr
            End If

            ' bankCode is passed to each lookup and read back as that party's bank code. It is
            ' cleared before each call so the receiver cannot inherit the payer's code.
            bankCode = String.Empty

            ' This reads PayerSettlAcc, which was copied from the order above, so that copy has to
            ' happen first.
            PayerBankName = BOS.CS.GetBankCaptionBySettlementAccount(PayerSettlAcc, bankCode)
            PayerBankCode = bankCode
            bankCode = String.Empty

            ReceiverBankName = BOS.CS.GetBankCaptionBySettlementAccount(ReceiverSettlAcc, bankCode)
            ReceiverBankCode = bankCode
        End With

        ' Company is built from the server on its own, after all fields taken from the order.
        Company = New CompanyRequisites(BOS)
    End Sub


End Class
