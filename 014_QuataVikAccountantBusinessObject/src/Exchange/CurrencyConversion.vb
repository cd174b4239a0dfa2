' Carries a currency conversion document between the exchange data format and the accountant
' business layer. The document has debit, credit, transit, income and expense account sides, plus
' amounts, rates and rounding settings. Import is the entry point: it builds a store request from
' the import mode, runs the attribute validations, copies the properties onto a new
' BusinessObjects.CurrencyConversion through InitializeDocument and hands that object to
' StoreDocument. Each side's rate pair is copied as given, except that a side whose currency code
' equals bos.NCC gets a rate of 1 per 1 when either its rate or its base is zero.
Imports System.Runtime.Serialization
Imports QuataVik.Core
Imports QuataVik.Core.Exchange

Namespace Exchange

    ''' <summary>
    ''' Հաշվարկային օրդերներ → Արժույթների փոխարկում
    ''' </summary>
    <DataContract(Namespace:="http://www.quatavik.am/Accountant/6.0")>
    Public Class CurrencyConversion
        Inherits ExchangeBaseDoc

        ''' <summary>
        ''' Sets every string member to String.Empty so that an instance built in code maps no
        ''' Nothing strings onto the business document. DataContractSerializer does not run this
        ''' constructor when it deserializes, so optional strings missing from incoming data stay
        ''' Nothing.
        ''' </summary>
        Public Sub New()
            DocumentNumber = String.Empty
            DebitCurrencyCode = String.Empty
            DebitSyntAcc = String.Empty
            DebitPartnerCode = String.Empty
            DebitAnalytic1Code = String.Empty
            DebitAnalytic2Code = String.Empty
            CreditCurrencyCode = String.Empty
            CreditSyntAcc = String.Empty
            CreditPartnerCode = String.Empty
            CreditAnalytic1Code = String.Empty
            CreditAnalytic2Code = String.Empty
            TransitSyntAcc = String.Empty
            TransitPartnerCode = String.Empty
            TransitAnalytic1Code = String.Empty
            TransitAnalytic2Code = String.Empty
            IncSyntAcc = String.Empty
            IncPartnerCode = String.Empty
            IncAnalytic1Code = String.Empty
            IncAnalytic2Code = String.Empty
            ExpSyntAcc = String.Empty
            ExpPartnerCode = String.Empty
            ExpAnalytic1Code = String.Empty
            ExpAnalytic2Code = String.Empty
            RoundDegree = 0
            PrevDayRate = False
            Comment = String.Empty
        End Sub

        ''' <summary>
        ''' Order fixes each member's position in the serialized data. Members with IsRequired:=True
        ''' make DataContractSerializer reject input that omits them; here those are the document
        ''' date, both currency codes, both main accounts, both amounts and PrevDayRate.
        ''' </summary>
        <DataMember(Order:=0, IsRequired:=True)> _
        <DateValidator(False)> _
        Public Property DocumentDate As Date

        <DataMember(Order:=1, IsRequired:=False)> _
        <StringValidator(13, False, TrimMode.All)> _
        Public Property DocumentNumber As String

        <DataMember(Order:=2, IsRequired:=True)> _
        <StringValidator(3, True, TrimMode.All)> _
        Public Property DebitCurrencyCode As String

        <DataMember(Order:=3, IsRequired:=True)> _
        <StringValidator(12, True, TrimMode.All)> _
        Public Property DebitSyntAcc As String

        <DataMember(Order:=4, IsRequired:=False)> _
        <StringValidator(12, False, TrimMode.All)> _
        Public Property DebitPartnerCode As String

        <DataMember(Order:=5, IsRequired:=False)> _
        <StringValidator(12, False, TrimMode.All)> _
        Public Property DebitAnalytic1Code As String

        <DataMember(Order:=6, IsRequired:=False)> _
        <StringValidator(12, False, TrimMode.All)> _
        Public Property DebitAnalytic2Code As String

        <DataMember(Order:=7, IsRequired:=True)> _
        <NumberValidator(16, 2, True, False)> _
        Public Property DebitAmount As Decimal

        ''' <summary>
        ''' InitializeDocument copies this rate and base as a pair to DbCurrRateValue and
        ''' DbCurrRateCount. A zero in either is replaced only when the debit currency equals
        ''' bos.NCC.
        ''' </summary>
        <DataMember(Order:=8, IsRequired:=False)> _
        <NumberValidator(11, 4, False, False)> _
        Public Property DebitCurrencyExchangeRate As Decimal

        <DataMember(Order:=9, IsRequired:=False)> _
        <NumberValidator(5, 0, False, False)> _
        Public Property DebitCurrencyExchangeBase As Decimal

        <DataMember(Order:=10, IsRequired:=True)> _
        <StringValidator(3, True, TrimMode.All)> _
        Public Property CreditCurrencyCode As String

        <DataMember(Order:=11, IsRequired:=True)> _
        <StringValidator(12, True, TrimMode.All)> _
        Public Property CreditSyntAcc As String

        <DataMember(Order:=12, IsRequired:=False)> _
        <StringValidator(12, False, TrimMode.All)> _
        Public Property CreditPartnerCode As String

        <DataMember(Order:=13, IsRequired:=False)> _
        <StringValidator(12, False, TrimMode.All)> _
        Public Property CreditAnalytic1Code As String

        <DataMember(Order:=14, IsRequired:=False)> _
        <StringValidator(12, False, TrimMode.All)> _
        Public Property CreditAnalytic2Code As String

        <DataMember(Order:=15, IsRequired:=True)> _
        <NumberValidator(16, 2, True, False)> _
        Public Property CreditAmount As Decimal

        <DataMember(Order:=16, IsRequired:=False)> _
        <NumberValidator(11, 4, False, False)> _
        Public Property CreditCurrencyExchangeRate As Decimal

        <DataMember(Order:=17, IsRequired:=False)> _
        <NumberValidator(5, 0, False, False)> _
        Public Property CreditCurrencyExchangeBase As Decimal

        ''' <summary>
        ''' The transit, income and expense accounts are optional and are copied to the business
        ''' document unchanged, including empty strings.
        ''' </summary>
        <DataMember(Order:=18, IsRequired:=False)> _
        <StringValidator(12, False, TrimMode.All)> _
        Public Property TransitSyntAcc As String

        <DataMember(Order:=19, IsRequired:=False)> _
        <StringValidator(12, False, TrimMode.All)> _
        Public Property TransitPartnerCode As String

        <DataMember(Order:=20, IsRequired:=False)> _
        <StringValidator(12, False, TrimMode.All)> _
        Public Property TransitAnalytic1Code As String

        <DataMember(Order:=21, IsRequired:=False)> _
        <StringValidator(12, False, TrimMode.All)> _
        Public Property TransitAnalytic2Code As String

        <DataMember(Order:=22, IsRequired:=False)> _
        <StringValidator(12, False, TrimMode.All)> _
        Public Property IncSyntAcc As String

        <DataMember(Order:=23, IsRequired:=False)> _
        <StringValidator(12, False, TrimMode.All)> _
        Public Property IncPartnerCode As String

        <DataMember(Order:=24, IsRequired:=False)> _
        <StringValidator(12, False, TrimMode.All)> _
        Public Property IncAnalytic1Code As String

        <DataMember(Order:=25, IsRequired:=False)> _
        <StringValidator(12, False, TrimMode.All)> _
        Public Property IncAnalytic2Code As String

        <DataMember(Order:=26, IsRequired:=False)> _
        <StringValidator(12, False, TrimMode.All)> _
        Public Property ExpSyntAcc As String

        <DataMember(Order:=27, IsRequired:=False)> _
        <StringValidator(12, False, TrimMode.All)> _
        Public Property ExpPartnerCode As String

        <DataMember(Order:=28, IsRequired:=False)> _
        <StringValidator(12, False, TrimMode.All)> _
        Public Property ExpAnalytic1Code As String

        <DataMember(Order:=29, IsRequired:=False)> _
        <StringValidator(12, False, TrimMode.All)> _
        Public Property ExpAnalytic2Code As String

        <DataMember(Order:=30, IsRequired:=False)> _
        <NumberValidator(1, 0, False, False)> _
        Public Property RoundDegree As Integer

        ''' <summary>
        ''' PrevDayRate is required on input, carries no validator attribute and is passed to the
        ''' business document as is.
        ''' </summary>
        <DataMember(Order:=31, IsRequired:=True)> _
        Public Property PrevDayRate As Boolean


        <DataMember(Order:=32, IsRequired:=False)> _
        <StringValidator(255, False, TrimMode.All)> _
        Public Property Comment As String

        ''' <summary>
        ''' The store request is created first because its MakeDraft flag decides the argument to
        ''' DoAttributeValidations, which receives True for a draft or for a deleted record.
        ''' Validation runs before any business document is built.
        ''' </summary>
        Public Overrides Sub Import(ByVal bosBase As BusinessObjectsServerBase, ByVal mode As ImportMode)
            Dim sr = CreateStoreRequest(mode)
            DoAttributeValidations(sr.MakeDraft OrElse IsDeleted)

            ' The implicit narrowing of bosBase to BusinessObjectsServer throws
            ' InvalidCastException at run time if the server passed in is of another type.
            Dim bos As BusinessObjectsServer = bosBase
            Dim doc As New BusinessObjects.CurrencyConversion(bos)
            InitializeDocument(bos, doc)
            ' StoreDocument receives the filled document together with the store request; if
            ' initialization throws, this call is never reached.
            StoreDocument(bos, doc, sr, False)
        End Sub

        ''' <summary>
        ''' Maps each exchange property one-to-one onto the business document; the per-side rate
        ''' handling is the only logic.
        ''' </summary>
        Private Sub InitializeDocument(bos As BusinessObjectsServer, doc As BusinessObjects.CurrencyConversion)
            With doc
                .DocDate = DocumentDate
                .DocNum = DocumentNumber
                .DbCurrCode = DebitCurrencyCode
                .DbSyntAcc = DebitSyntAcc
                .DbPartnerCode = DebitPartnerCode
                .DbAnalytic1Code = DebitAnalytic1Code
                .DbAnalytic2Code = DebitAnalytic2Code
                .DbSumm = DebitAmount
                ' Both rate fields fall back to 1 together, and only on the side whose currency
                ' equals bos.NCC. For example, rate 0 with base 1 becomes value 1, count 1, while
                ' rate 400.5 with base 1 is kept. A currency that does not match keeps even a zero
                ' rate or base.
                If DebitCurrencyCode = bos.NCC Then
                    If DebitCurrencyExchangeBase = 0 OrElse DebitCurrencyExchangeRate = 0 Then
                        .DbCurrRateValue = 1
                        .DbCurrRateCount = 1
                    Else
                        .DbCurrRateValue = DebitCurrencyExchangeRate
                        .DbCurrRateCount = DebitCurrencyExchangeBase
                    End If
                Else
                    .DbCurrRateValue = DebitCurrencyExchangeRate
                    .DbCurrRateCount = DebitCurrencyExchangeBase
                End If

                .CrCurrCode = CreditCurrencyCode
                .CrSyntAcc = CreditSyntAcc
                .CrPartnerCode = CreditPartnerCode
                .CrAnalytic1Code = CreditAnalytic1Code
                .CrAnalytic2Code = CreditAnalytic2Code
                .CrSumm = CreditAmount
                ' The credit side follows the same rule as the debit side but independently, so
                ' one side can fall back to 1 per 1 while the other keeps its given rate.
                If CreditCurrencyCode = bos.NCC Then

                    If CreditCurrencyExchangeBase = 0 OrElse CreditCurrencyExchangeRate = 0 Then
                        .CrCurrRateValue = 1
                        .CrCurrRateCount = 1
                    Else
                        .CrCurrRateValue = CreditCurrencyExchangeRate
                        .CrCurrRateCount = CreditCurrencyExchangeBase
                    End If
                Else
                    .CrCurrRateValue = CreditCurrencyExchangeRate
                    .CrCurrRateCount = CreditCurrencyExchangeBase
                End If

                .TransitSyntAcc = TransitSyntAcc
                .TransitPartnerCode = TransitPartnerCode
                .TransitAnalytic1Code = TransitAnalytic1Code
                .TransitAnalytic2Code = TransitAnalytic2Code

                .IncSyntAcc = IncSyntAcc
                .IncPartnerCode = IncPartnerCode
                .IncAnalytic1Code = IncAnalytic1Code
                .IncAnalytic2Code = IncAnalytic2Code

                .ExpSyntAcc = ExpSyntAcc
                .ExpPartnerCode = ExpPartnerCode
                .ExpAnalytic1Code = ExpAnalytic1Code
                .ExpAnalytic2Code = ExpAnalytic2Code

                ' The settings and comment pass through without further checks here; any range
                ' checks rely on the attributes validated in Import.
                .RoundDegree = RoundDegree
                .PrevDayRate = PrevDayRate
                .Comment = Comment
            End With
        End Sub

    End Class

End Namespace
