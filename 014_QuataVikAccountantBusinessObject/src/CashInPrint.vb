' Turns a CashIn document into flat string and decimal properties ready for printing, resolving
' partner, currency, analytic captions and company requisites through the BusinessObjectsServer
' caches. All the work happens in the constructor, which reads the document once, copies its
' fields and runs the lookups. The read-only text properties are computed on every read from the
' stored sums and from the currency captions the constructor set, so they reflect whatever the
' constructor found.
Imports QuataVik.Core

Public Class CashInPrint
    Implements IAnalyticable

#Region "Properties"

    Property Payer As String = String.Empty
    Property DocNum As String = String.Empty
    Property CorrSyntAcc As String = String.Empty
    Property AnalyticGroup1Code As String = String.Empty Implements IAnalyticable.AnalyticGroup1Code
    Property AnalyticGroup1Caption As String = String.Empty Implements IAnalyticable.AnalyticGroup1Caption
    Property AnalyticGroup2Code As String = String.Empty Implements IAnalyticable.AnalyticGroup2Code
    Property AnalyticGroup2Caption As String = String.Empty Implements IAnalyticable.AnalyticGroup2Caption
    Property Base As String = String.Empty
    Property Attached As String = String.Empty
    Property DocDate As String = String.Empty
    Property DocDateToSymbol As String = String.Empty
    Property SummAMD As Decimal = 0
    Property SummCUR As Decimal = 0
    Property Company As PrintUtils.CompanyRequisites
    Property Partner As New PrintUtils.PartnerInfo
    ''' <summary>
    ''' The captions for the SummAMD texts come from resources and are never changed by the
    ''' constructor.
    ''' </summary>
    Private Property DbCurrCodeUnitCaption As String = Resources.Resources.Dram
    Private Property DbCurrCodeCentCaption As String = Resources.Resources.Luma
    ''' <summary>
    ''' These single-space defaults remain when the document's currency code finds no cache row, so
    ''' the SummCUR texts are then built with blank captions.
    ''' </summary>
    Private Property CrCurrCodeUnitCaption As String = Space(1)
    Private Property CrCurrCodeCentCaption As String = Space(1)
    Property CurrencyName As String = String.Empty
    Property CurrencyCode As String = String.Empty

    ''' <summary>
    ''' The four text properties differ only in which sum and caption pair they pass and in the last
    ''' STOC argument, which is True here and in SumInWordsAMD and False in the _En pair.
    ''' </summary>
    ReadOnly Property SumInWordsCur As String
        Get
            Return SummCUR.STOC(CrCurrCodeUnitCaption, CrCurrCodeCentCaption, True, True)
        End Get
    End Property

    ReadOnly Property SumInWordsAMD As String
        Get
            Return SummAMD.STOC(DbCurrCodeUnitCaption, DbCurrCodeCentCaption, True, True)
        End Get
    End Property

    ReadOnly Property SumInWordsCur_En As String
        Get
            Return SummCUR.STOC(CrCurrCodeUnitCaption, CrCurrCodeCentCaption, True, False)
        End Get
    End Property

    ReadOnly Property SumInWordsAMD_En As String
        Get
            Return SummAMD.STOC(DbCurrCodeUnitCaption, DbCurrCodeCentCaption, True, False)
        End Get
    End Property
#End Region

#Region "Constructor"

    Sub New(ByVal Doc As CashIn, ByVal BOS As BusinessObjectsServer)

        Dim cDoc As CashIn = Doc

        With cDoc
            ' Partner details are copied only when the partner code is not blank; otherwise
            ' Me.Partner keeps its defaults except for Code, which is set below.
            If Not String.IsNullOrWhiteSpace(.PartnerCode) Then

                Dim Partner As Directories.PartnersCacheRow = Nothing
                ' A PartnerID of -1 selects lookup by code, and any other value selects lookup by
                ' ID. The local Partner shadows the property, so Me. is needed to reach the
                ' property.
                If .PartnerID = -1 Then
                    Partner = BOS.Cache.Partners.GetPartnerByCode(.PartnerCode, True)
                Else
                    Partner = BOS.Cache.Partners.GetPartnerByID(.PartnerID, True)
                End If

                If Partner IsNot Nothing Then

                    Me.Partner.TaxCode = Partner.TaxCode

                    Me.Partner.Name = Partner.Caption
                    ' For example, a blank or whitespace FullCaption with Caption "ABC" gives
                    ' FullName "ABC".
                    Me.Partner.FullName = If(String.IsNullOrWhiteSpace(Partner.FullCaption), Partner.Caption, Partner.FullCaption)
                    Me.Partner.ChiefAccountantFIO = Partner.ChiefaccFIO
                    Me.Partner.ChiefAccountantPost = Partner.ChiefaccPost
                    Me.Partner.ManagerName = Partner.ManagerFIO
                    Me.Partner.ManagerPost = Partner.ManagerPost
                    Me.Partner.Address = Partner.Address
                    Me.Partner.BusAddress = Partner.BusinessAddress
                    Me.Partner.PhoneNumber = Partner.Phone
                    Me.Partner.SettlementAccount = Partner.DefaultSettlAcc

                End If
            End If

            Me.Partner.Code = .PartnerCode

            ' Date.MinValue counts as no date, which leaves both date strings empty.
            If .DocDate <> Date.MinValue Then
                Me.DocDateToSymbol = .DocDate.DateToSymbol(False, True)
                Me.DocDate = .DocDate.FormatDDMMYY
            End If
            Me.CorrSyntAcc = .CorrSyntAcc
            Me.AnalyticGroup1Code = .AnalyticGroup1
            Me.AnalyticGroup2Code = .AnalyticGroup2
            Me.AnalyticGroup1Caption = PrintUtils.Utils.GetAnalyticCaptionByCode(BOS, .AnalyticGroup1, True)
            Me.AnalyticGroup2Caption = PrintUtils.Utils.GetAnalyticCaptionByCode(BOS, .AnalyticGroup2, False)
            Me.SummAMD = .SummNCC
            Me.SummCUR = .Summ

            Me.Base = .Base
            Me.Attached = .Attached
            Me.DocNum = .DocNum
            ' The comparison ignores outer spaces, so PayerName " ABC " matching Partner.Name
            ' "ABC" prints the partner's FullName; otherwise the typed payer name is printed
            ' unchanged.
            If .PayerName.Trim() = Me.Partner.Name.Trim Then
                Me.Payer = Me.Partner.FullName
            Else
                Me.Payer = .PayerName
            End If
            ' Only a currency that is found overwrites the foreign-currency captions, name and
            ' code.
            Dim Currency = BOS.Cache.Currencies.GetCurrencyByCode(.CurrCode, True)
            If Currency IsNot Nothing Then
                CrCurrCodeUnitCaption = Currency.UnitName
                CrCurrCodeCentCaption = Currency.CentName
                CurrencyName = Currency.Caption
                CurrencyCode = Currency.Curr
            End If
        End With
        Company = New PrintUtils.CompanyRequisites(BOS)
    End Sub

#End Region
End Class
