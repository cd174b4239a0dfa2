' Handles revaluation documents for a foreign-currency account. Store checks the document's
' account, partner and analytic codes against the caches, then decides whether system entries may
' be rebuilt. It then either builds them through InnerGenerateSystemEntries or sets Summ from the
' stored entries, and finally hands over to the base Store. Generation asks CalcRevaluateSum for a
' rounded amount and posts it against an income account when positive, or an expense account when
' negative, with the revalued account on the other side. PartnerRevaluation reuses all of this but
' demands a partner code, and the CanRegenerateEntries field carries its regeneration decision
' into the base Store.
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.EntriesEngine
Imports ExchAcc = QuataVik.Accountant.BusinessObjects.Exchange

''' <summary>
''' Revaluation variant tied to one partner: it adds a partner check and a per-partner last-entry
''' check before delegating everything else to SyntAccRevaluation.
''' </summary>
Public Class PartnerRevaluation
    Inherits SyntAccRevaluation

    Public Sub New(ByVal BOS As BusinessObjectsServer)
        ' Nothing passed for a Guid parameter becomes Guid.Empty, so this overload never loads a
        ' stored document.
        MyClass.New(BOS, Nothing)
    End Sub

    ''' <summary>
    ''' MyBase.New(BOS) reaches the base two-argument constructor with an empty Guid, so the base
    ''' sets CurrCode and the analytic flags without loading; the load happens once, here, after
    ''' that setup.
    ''' </summary>
    Public Sub New(ByVal BOS As BusinessObjectsServer, ByVal mISN As Guid)
        MyBase.New(BOS)

        If Not mISN.Equals(Guid.Empty) Then
            MyBase.Load(mISN)
        End If
    End Sub

    ''' <summary>
    ''' Runs its own checks first and then calls the base Store, which resets CanRegenerateEntries
    ''' only when DocType is SyntAccRevaluationDoc. For other document types the value decided here
    ''' is what the base reads when it regenerates.
    ''' </summary>
    Public Overrides Sub Store(ByVal sr As StoreRequest)
        CanRegenerateEntries = True
        If Not BOS.ConvertMode Then
            ' A partner code is mandatory for this document type except in ConvertMode, where all
            ' checks in this method are skipped.
            If String.IsNullOrWhiteSpace(PartnerCode) Then _
               Throw New ASException(String.Format(QuataVik.Core.Resources.FieldIsEmpty, QuataVik.Core.Resources.Partner), "PartnerCode")

            ' Same guard as the base uses: only an explicit regeneration, in the
            ' regenerate-or-delete mode, of a saved, non-draft document that already has entries
            ' and is not being turned into a draft.
            If sr.StoreMode = StoreMode.WithRegenerateSystemEntriesOrDeleteEntries AndAlso sr.RegenerateEntries AndAlso GetStoredEntriesList.Count > 0 AndAlso StoredInDb AndAlso Not IsDraftOrDeleted AndAlso Not sr.MakeDraft Then
                ' PartnerID is refreshed from the current code before the lookup, because the code
                ' may have been edited since the document was loaded.
                PartnerID = GetPartnerIDFromPartnerCode(BOS, PartnerCode, Nothing)
                ' When the date returned for this account, partner, currency and operation "R" is
                ' on or after DocDate, the entries are kept; only their document number and
                ' comment are updated. Example: DocDate is the 10th and the last such entry is
                ' dated the 12th, so no regeneration happens.
                If BOS.CS.GetLastEntriesDate(SyntAcc, PartnerID, CurrCode, ISN, "R") >= DocDate Then
                    CanRegenerateEntries = False
                    BOS.CS.UpdateEntriesDocNumField(ISN, DocNum)
                    BOS.CS.UpdateEntriesCommentField(ISN, Comment, -1)
                End If
            End If
        End If

        MyBase.Store(sr)
    End Sub

    ''' <summary>
    ''' The clone is built without an ISN, so nothing is loaded; CopyDoc then fills it from this
    ''' document.
    ''' </summary>
    Friend Overrides Function Clone() As Document
        Dim OutDoc As New PartnerRevaluation(BOS)
        CopyDoc(OutDoc)
        Return OutDoc
    End Function

    ''' <summary>
    ''' Uses the shared generator; because Store requires PartnerCode, a call coming from Store
    ''' takes the partner branch of CalcRevaluateSum.
    ''' </summary>
    Public Overrides Function GenerateSystemEntries() As List(Of EntriesRow)
        Return InnerGenerateSystemEntries()
    End Function

    ''' <summary>
    ''' The partner exchange object is filled by the base CopyDocForExport, which accepts it because
    ''' its parameter type is the base exchange class.
    ''' </summary>
    Public Overrides Function PrepareToExport() As QuataVik.Core.Exchange.ExchangeBase()
        Dim DocSyntAccRevaluation As New ExchAcc.PartnerRevaluation()
        CopyDocForExport(DocSyntAccRevaluation)
        Return {DocSyntAccRevaluation}
    End Function
End Class

''' <summary>
''' Revaluation document for one account in one currency; it yields a single system entry whose
''' amount comes from CalcRevaluateSum.
''' </summary>
Public Class SyntAccRevaluation
    Inherits Document

    ''' <summary>
    ''' Account being revalued: the debit side when the amount is positive and the credit side when
    ''' it is negative, always in CurrCode.
    ''' </summary>
    Public Property SyntAcc As String = ""
    '--- Գործընկեր ---
    Public Property PartnerCode As String = ""

    'Տվյալների տեղափոխություններ Բառացի կոդը (գումարի մուտքագրում)
    Public Property IncomeSyntAcc As String = ""
    'Տվյալների տեղափոխություններ Բառացի կոդը (գումարի դուրսգրում)
    Public Property ExpenseSyntAcc As String = ""

    '--- Եկամուտների Վերլուծաանի խումբ 1 ---
    Public Property IncAccAnalyticGroup1 As String = ""

    '--- Եկամուտների Վերլուծաանի խումբ 2 ---
    Public Property IncAccAnalyticGroup2 As String = ""

    '--- Եկամուտների Գործընկեր ---
    Public Property IncAccPartnerCode As String = ""

    '--- Ծախսերի Վերլուծաանի խումբ 1 ---
    Public Property ExpAccAnalyticGroup1 As String = ""

    '--- Ծախսերի Վերլուծաանի խումբ 2 ---
    Public Property ExpAccAnalyticGroup2 As String = ""

    '--- Ծախսերի Գործընկեր ---
    Public Property ExpAccPartnerCode As String = ""

    ''' <summary>
    ''' Both are set once at construction from Params.AnalyticsCount (for example, a count of 1
    ''' enables only the first) and stay False in ConvertMode, which turns off every analytic check
    ''' in Store.
    ''' </summary>
    Private IsAnalytic1Enabled As Boolean = False
    Private IsAnalytic2Enabled As Boolean = False

    ''' <summary>
    ''' Decimal places passed to RoundAs on the computed amount; a sum that rounds to zero makes
    ''' generation throw.
    ''' </summary>
    Public Property RoundDegree As Integer = 2
    ''' <summary>
    ''' Passed unchanged to CalcRevaluateSum.
    ''' </summary>
    Public Property PrevDayRate As Boolean

    ''' <summary>
    ''' Friend so PartnerRevaluation can set it before calling the base Store; it is read only on
    ''' the regeneration path of Store.
    ''' </summary>
    Friend CanRegenerateEntries As Boolean = True

    Public Sub New(ByVal BOS As BusinessObjectsServer)
        MyClass.New(BOS, Nothing)
    End Sub

    Public Sub New(ByVal BOS As BusinessObjectsServer, ByVal mISN As Guid)
        MyBase.New(BOS, True, "")

        ' Starts empty so Store rejects the document until a currency is chosen.
        CurrCode = ""

        If Not BOS.ConvertMode Then
            IsAnalytic1Enabled = (BOS.Params.AnalyticsCount <> 0)
            IsAnalytic2Enabled = (BOS.Params.AnalyticsCount = 2)
        End If

        ' Loading comes after the analytic flags are set, so they are already in place when
        ' ParseBody runs.
        If Not mISN.Equals(Guid.Empty) Then
            MyBase.Load(mISN)
        End If

    End Sub

    ''' <summary>
    ''' The keys written here must match the ones ParseBody reads; renaming one side alone loses
    ''' that field on reload.
    ''' </summary>
    Protected Overrides Sub FillBody(ByVal bodyWriter As Core.DocumentBodyWriter)
        CommonFillBody(bodyWriter)
        With bodyWriter
            .WriteString("SyntAcc", SyntAcc)
            .WriteString("IncomeSyntAcc", IncomeSyntAcc)
            .WriteString("IncAccPartnerCode", IncAccPartnerCode)
            .WriteString("IncAccAnalyticGroup1", IncAccAnalyticGroup1)
            .WriteString("IncAccAnalyticGroup2", IncAccAnalyticGroup2)
            .WriteString("ExpenseSyntAcc", ExpenseSyntAcc)
            .WriteString("ExpAccPartnerCode", ExpAccPartnerCode)
            .WriteString("ExpAccAnalyticGroup1", ExpAccAnalyticGroup1)
            .WriteString("ExpAccAnalyticGroup2", ExpAccAnalyticGroup2)
            .WriteInteger("RoundDegree", RoundDegree)
            .WriteBoolean("PrevDayRate", PrevDayRate)
        End With
    End Sub

    ''' <summary>
    ''' Mirror of FillBody; each value comes back under the same key it was written with.
    ''' </summary>
    Protected Overrides Sub ParseBody(ByVal bodyReader As Core.DocumentBodyReader)
        CommonParseBody(bodyReader)
        With bodyReader
            SyntAcc = .GetString("SyntAcc")
            IncomeSyntAcc = .GetString("IncomeSyntAcc")
            IncAccPartnerCode = .GetString("IncAccPartnerCode")
            IncAccAnalyticGroup1 = .GetString("IncAccAnalyticGroup1")
            IncAccAnalyticGroup2 = .GetString("IncAccAnalyticGroup2")
            ExpenseSyntAcc = .GetString("ExpenseSyntAcc")
            ExpAccPartnerCode = .GetString("ExpAccPartnerCode")
            ExpAccAnalyticGroup1 = .GetString("ExpAccAnalyticGroup1")
            ExpAccAnalyticGroup2 = .GetString("ExpAccAnalyticGroup2")
            RoundDegree = .GetInteger("RoundDegree")
            PrevDayRate = .GetBoolean("PrevDayRate")
        End With
    End Sub

    ''' <summary>
    ''' Turns the edited partner code into PartnerID before saving; skipped in ConvertMode.
    ''' </summary>
    Protected Overrides Sub GettingIdentifiersFromCodes()
        If Not BOS.ConvertMode Then
            PartnerID = GetPartnerIDFromPartnerCode(BOS, PartnerCode, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Runs even in ConvertMode, so PartnerCode always reflects the stored PartnerID after loading.
    ''' </summary>
    Protected Overrides Sub GettingCodesFromIdentifiers()
        PartnerCode = GetPartnerCodeFromPartnerID(BOS, PartnerID, Nothing)
    End Sub

    ''' <summary>
    ''' Order matters: clean the text, validate, decide whether entries are regenerated, build
    ''' entries or recompute Summ, and only then let ProcessStoreMode or the base Store save. A
    ''' validation exception stops the method before anything is saved.
    ''' </summary>
    Public Overrides Sub Store(ByVal sr As StoreRequest)
        RemoveIllegalChars()
        If DocType = DocumentType.SyntAccRevaluationDoc Then CanRegenerateEntries = True
        If Not BOS.ConvertMode Then
            With BOS
                ' The document date must fall in the working period before any other check runs.
                .CS.CheckWorkingPeriod(DocDate, True, "Date")

                If String.IsNullOrWhiteSpace(CurrCode) Then _
                   Throw New ASException(String.Format(QuataVik.Core.Resources.FieldIsEmpty, QuataVik.Core.Resources.Currency), "CurrCode")
                If String.IsNullOrWhiteSpace(_SyntAcc) Then _
                   Throw New ASException(String.Format(QuataVik.Core.Resources.FieldIsEmpty, QuataVik.Core.Resources.Account), "SyntAcc")

                '*** Ստուգել կեղծ հաշվի կոռեկտությունը`
                '@@@ ՀԿ ՀՀԿ 277
                'կեղծ հաշվ. Չի կարելի կեղծ դարձնել Գործընկեր=Բազայի
                Dim SyntAccRow As AccountsCacheRow = .Cache.Accounts.GetAccountByCode(_SyntAcc, True)
                ' The revalued account must exist in the accounts cache; every later flag check
                ' reads this row.
                If SyntAccRow Is Nothing Then
                    Throw New ASException(String.Format(Resources.Resources.AccountIsNotExistChartOfAccounts, _SyntAcc.Trim()))
                End If

                'Բառացի կոդով ձևակերպված փաստաթղթում, պարտադիր դաշտերի առկայության
                'ստուգման նպատակով կատարային կոռեկտությունների ստուգում
                If SyntAccRow.Ident AndAlso String.IsNullOrWhiteSpace(_PartnerCode) Then _
                   Throw New ASException(Resources.Resources.CnvrsDbPartnerIsEmpty, "PartnerCode")

                'Analytic1
                If IsAnalytic1Enabled Then
                    ' The document's inherited analytic codes are required only when analytics are
                    ' enabled and the account carries that analytic; a code that is set must also
                    ' exist in its cache.
                    If SyntAccRow.Analytic1 Then
                        If String.IsNullOrWhiteSpace(AnalyticGroup1) Then _
                           Throw New ASException(Resources.Resources.DbAnalytic1IsEmpty, "Analytic1Code")
                        If .Cache.AnalyticGroup1.GetAnalyticGroup1ByCode(AnalyticGroup1, True) Is Nothing Then _
                           Throw New ASException(String.Format(Resources.Resources.Analytic1CodeIsNotExist, AnalyticGroup1), "Analytic1Code")
                    End If
                End If

                'Analytic2
                If IsAnalytic2Enabled Then
                    If SyntAccRow.Analytic2 Then
                        If String.IsNullOrWhiteSpace(AnalyticGroup2) Then _
                           Throw New ASException(Resources.Resources.DbAnalytic2IsEmpty, "Analytic2Code")
                        If .Cache.AnalyticGroup2.GetAnalyticGroup2ByCode(AnalyticGroup2, True) Is Nothing Then _
                           Throw New ASException(String.Format(Resources.Resources.Analytic2CodeIsNotExist, AnalyticGroup2), "Analytic2Code")
                    End If
                End If

                ' The income account is optional, because generation falls back to
                ' Params.IncomeAccount. When it is given, it gets the same existence, partner and
                ' analytic checks as the main account, using the income fields.
                If Not String.IsNullOrWhiteSpace(IncomeSyntAcc) Then
                    '*** Ստուգել կեղծ հաշվի կոռեկտությունը
                    '@@@ ՀԿ ՀՀԿ 277
                    'կեղծ հաշվ. Չի կարելի կեղծ դարձնել Գործընկեր=Բազայի
                    Dim IncomeSyntAcc1 As AccountsCacheRow = .Cache.Accounts.GetAccountByCode(_IncomeSyntAcc, True)
                    If IncomeSyntAcc1 Is Nothing Then
                        Throw New ASException(String.Format(Resources.Resources.AccountIsNotExistChartOfAccounts, _IncomeSyntAcc.Trim()), "IncomeSyntAcc")
                    End If

                    'Բառացի կոդով ձևակերպված փաստաթղթում, պարտադիր դաշտերի առկայության
                    'ստուգման նպատակով կատարային կոռեկտությունների ստուցումը
                    If IncomeSyntAcc1.Ident AndAlso String.IsNullOrWhiteSpace(_IncAccPartnerCode) Then _
                       Throw New ASException(Resources.Resources.IncomePartnerEmpty, "IncAccPartner")

                    'Analytic1
                    If IsAnalytic1Enabled Then
                        If IncomeSyntAcc1.Analytic1 Then
                            If String.IsNullOrWhiteSpace(_IncAccAnalyticGroup1) Then _
                               Throw New ASException(Resources.Resources.IncomeAnalytic1Empty, "IncAccAnalytic1")
                            If .Cache.AnalyticGroup1.GetAnalyticGroup1ByCode(_IncAccAnalyticGroup1, True) Is Nothing Then _
                               Throw New ASException(String.Format(Resources.Resources.Analytic1CodeIsNotExist, _IncAccAnalyticGroup1), "IncAccAnalytic1")
                        End If
                    End If

                    'Analytic2
                    If IsAnalytic2Enabled Then
                        If IncomeSyntAcc1.Analytic2 Then
                            If String.IsNullOrWhiteSpace(_IncAccAnalyticGroup2) Then _
                               Throw New ASException(Resources.Resources.IncomeAnalytic2Empty, "IncAccAnalytic2")
                            If .Cache.AnalyticGroup2.GetAnalyticGroup2ByCode(_IncAccAnalyticGroup2, True) Is Nothing Then _
                               Throw New ASException(String.Format(Resources.Resources.Analytic2CodeIsNotExist, _IncAccAnalyticGroup2), "IncAccAnalytic2")
                        End If
                    End If
                End If

                ' Same optional checks for the expense account and its fields, with generation
                ' falling back to Params.ExpensesAccount.
                If Not String.IsNullOrWhiteSpace(ExpenseSyntAcc) Then
                    '*** Ստուգել կեղծ հաշվի կոռեկտությունը
                    '@@@ ՀԿ ՀՀԿ 277
                    'կեղծ հաշվ. Չի կարելի կեղծ դարձնել Գործընկեր=Բազայի
                    Dim ExpenseSyntAcc1 As AccountsCacheRow = .Cache.Accounts.GetAccountByCode(_ExpenseSyntAcc, True)
                    ' Stops the check here so the flag reads below never touch a missing row.
                    If ExpenseSyntAcc1 Is Nothing Then _
                       Throw New ASException(String.Format(Resources.Resources.AccountIsNotExistChartOfAccounts, _ExpenseSyntAcc.Trim()), "ExpenseSyntAcc")

                    If ExpenseSyntAcc1.Ident AndAlso String.IsNullOrWhiteSpace(_ExpAccPartnerCode) Then _
                       Throw New ASException(Resources.Resources.ExpensePartnerEmpty, "ExpAccPartner")

                    'Analytic1
                    If IsAnalytic1Enabled Then
                        If ExpenseSyntAcc1.Analytic1 Then
                            If String.IsNullOrWhiteSpace(_ExpAccAnalyticGroup1) Then _
                               Throw New ASException(Resources.Resources.ExpenseAnalytic1Empty, "ExpAccAnalytic1")
                            If .Cache.AnalyticGroup1.GetAnalyticGroup1ByCode(_ExpAccAnalyticGroup1, True) Is Nothing Then _
                               Throw New ASException(String.Format(Resources.Resources.Analytic1CodeIsNotExist, _ExpAccAnalyticGroup1), "ExpAccAnalytic1")
                        End If
                    End If

                    'Analytic2
                    If IsAnalytic2Enabled Then
                        If ExpenseSyntAcc1.Analytic2 Then
                            If String.IsNullOrWhiteSpace(_ExpAccAnalyticGroup2) Then _
                               Throw New ASException(Resources.Resources.ExpenseAnalytic2Empty, "ExpAccAnalytic2")
                            If .Cache.AnalyticGroup2.GetAnalyticGroup2ByCode(_ExpAccAnalyticGroup2, True) Is Nothing Then _
                               Throw New ASException(String.Format(Resources.Resources.Analytic2CodeIsNotExist, _ExpAccAnalyticGroup2), "ExpAccAnalytic2")
                        End If
                    End If
                End If

                ' A plain save with no regenerate, delete or draft request would leave a new,
                ' draft or deleted document without entries, so regeneration is switched on for
                ' that case.
                If Not sr.RegenerateEntries AndAlso Not sr.DeleteEntries AndAlso Not sr.MakeDraft Then
                    If GetStoredEntriesList.Count = 0 Then
                        'Դեպքը դեռ չի պատահել, բայց պետք է պաշտպանվել կոդի ռեդակտորի կողմից
                        'Chk_7675
                        If Not StoredInDb OrElse IsDraftOrDeleted Then
                            sr.RegenerateEntries = True
                        End If
                    End If
                End If

                ' Only the plain document type uses this partner-less date check;
                ' PartnerRevaluation does its own check, keyed by partner, before reaching here.
                If DocType = DocumentType.SyntAccRevaluationDoc Then
                    '*** Ստուգում է արդյոք գործողության ենթարկվող փաստաթուղթը դեռ բլոկավորված չի Բազայի տարեկան շարժերի փոփոխության արդյունքում
                    If sr.StoreMode = StoreMode.WithRegenerateSystemEntriesOrDeleteEntries AndAlso sr.RegenerateEntries AndAlso GetStoredEntriesList.Count > 0 AndAlso StoredInDb AndAlso Not IsDraftOrDeleted AndAlso Not sr.MakeDraft Then
                        ' The same rule as in PartnerRevaluation, without a partner: later "R"
                        ' entries dated on or after DocDate block regeneration, and only the
                        ' number and comment are pushed to the existing entries.
                        If .CS.GetLastEntriesDate(SyntAcc, CurrCode, ISN, "R") >= DocDate Then
                            CanRegenerateEntries = False
                            .CS.UpdateEntriesDocNumField(ISN, DocNum)
                            .CS.UpdateEntriesCommentField(ISN, Comment, -1)
                        End If
                    End If
                End If
            End With
        End If

        ' ValidateOnRegenerateSystemEntries runs only when regeneration was requested; if it
        ' returns False, neither this branch nor the Summ branch below runs.
        If sr.RegenerateEntries AndAlso ValidateOnRegenerateSystemEntries(sr) Then
            If CanRegenerateEntries Then
                ' The generator throws when the currency or account is unusable or the amount is
                ' zero, so a failed generation aborts the store before anything is saved.
                Dim generatedSystemEntries As List(Of EntriesRow) = GenerateSystemEntries()

                'Օգտագործվում է սիստեմային գործառնական գրառումներ ստեղծելու վերչին տարբերակը
                SetNewEntryList()
                ' Each generated row is added to the fresh list started by SetNewEntryList, so old
                ' system entries are not mixed in.
                For Each entry As EntriesRow In generatedSystemEntries
                    AddNewEntry(entry)
                Next
                If sr.MakeDraft Then
                    'Տարբեր սյունակներում դիմելու դեպքում տեղափոխության գումարը զրոյացնելու դեպքում սիստեմային գործառնական գրառումները ստեղծվելու ժամանակ տեղափոխության գումարը նույնպես զրոյացվում է, քանի որ գործառնական գրառումներ ոչ մի գործընկերոջ համար ստեղծվելու չեն
                    'Փաստաթղթի գումարը նույնպես պետք է զրոյացվի
                    Summ = Decimal.Zero
                End If
            End If
        ElseIf Not BOS.ConvertMode Then

            'Ստեղծվում է միայն, եթե մուտքագրվում, թարմացվում կամ վերականգնվում է նախագծի կարգավիճակում գտնվող փաստաթուղթ կամ փաստաթղթի գործողությունը ջնջումն է
            If sr.DeleteEntries Then
                ' Deleting entries leaves nothing to total, so the document sum is zeroed.
                Summ = Decimal.Zero
            Else
                ' Without regeneration the sum follows whatever entries are already stored,
                ' including manually edited ones.
                Summ = CalcEntriesListSumm()
            End If
        End If

        ' The base Store runs only when ProcessStoreMode reports that it did not handle the
        ' request itself.
        If Not ProcessStoreMode(sr) Then
            MyBase.Store(sr)
        End If
    End Sub
    '---------------------------------------------------------------------
    'Առկա գործառնական գրառումների գումարի հաշվարկը
    Private Function CalcEntriesListSumm() As Decimal
        ' Adds the SummNCC of every stored entry and returns 0 for an empty list; for example,
        ' entries of 120.50 and -20.50 give 100.00.
        Dim Result As Decimal = 0
        For Each entry As EntriesRow In GetStoredEntriesList
            Result = Decimal.Add(Result, entry.SummNCC)
        Next

        Return Result
    End Function

    Friend Overrides Function Clone() As Document
        ' A fresh, unloaded document receives the copied fields; its ISN and number are not
        ' copied.
        Dim OutDoc As New SyntAccRevaluation(BOS)
        CopyDoc(OutDoc)
        Return OutDoc
    End Function

    '---------------------------------------------------------------------
    Protected Friend Function InnerGenerateSystemEntries() As List(Of EntriesRow)
        ' Returns at most one entry. It throws when the currency is empty or equals BOS.NCC, when
        ' SyntAcc is empty, or when the rounded amount is zero. On success Summ is left holding
        ' the signed amount.
        Dim Result As New List(Of EntriesRow)

        ' A non-blank PartnerCode makes both the amount calculation and the entry use that
        ' partner.
        Dim WillBePartnerIncome As Boolean = (Not String.IsNullOrWhiteSpace(PartnerCode))

        'Փաստաթղթի տաբ-ում մուտքագրված տվյալների արտաքին կոռեկտության ստուգումները։
        If CurrCode <> BOS.NCC AndAlso Not String.IsNullOrWhiteSpace(CurrCode) AndAlso Not String.IsNullOrWhiteSpace(SyntAcc) Then
            ' Summ is zeroed before the calculation, so it stays 0 if CalcRevaluateSum or the
            ' partner lookup throws.
            Dim CalculatedRevValue As Decimal = 0

            Summ = CalculatedRevValue

            If WillBePartnerIncome Then
                Dim partner As PartnersCacheRow = BOS.Cache.Partners.GetPartnerByCode(PartnerCode, True)
                ' The partner's ID comes from the partners cache and the code is passed alongside
                ' it; the result is rounded to RoundDegree places.
                CalculatedRevValue = (BOS.CS.CalcRevaluateSum(SyntAcc, partner.PartID, CurrCode, DocDate, PrevDayRate, ISN, PartnerCode, AnalyticGroup1, AnalyticGroup2)).RoundAs(RoundDegree)
            Else
                ' Without a partner, -1 and an empty code are passed in place of the partner
                ' arguments.
                CalculatedRevValue = (BOS.CS.CalcRevaluateSum(SyntAcc, -1, CurrCode, DocDate, PrevDayRate, ISN, "", AnalyticGroup1, AnalyticGroup2)).RoundAs(RoundDegree)
            End If

            ' A raw amount that rounds to nothing still counts as zero; for example, 0.004 at
            ' RoundDegree 2 becomes 0.00 and the exception below is thrown.
            If CalculatedRevValue <> Decimal.Zero Then
                ' These locals hide the properties of the same name, so the stored values are
                ' read through Me. The analytic locals stay empty unless the target account
                ' carries that analytic, or when analytics are off; the expense partner follows
                ' only the account's partner flag. That keeps the entry from getting codes the
                ' account does not use.
                Dim IncAccAnalyticGroup1 As String = ""
                Dim IncAccAnalyticGroup2 As String = ""
                Dim ExpAccAnalyticGroup1 As String = "" 'Ծախսերի Վերլուծաանի խումբ 1
                Dim ExpAccAnalyticGroup2 As String = "" 'Ծախսերի Վերլուծաանի խումբ 2
                Dim ExpAccPartnerCode As String = "" 'Ծախսերի Գործընկեր
                ' Positive amount: debit the revalued account in CurrCode and credit the income
                ' account in BOS.NCC.
                If CalculatedRevValue > Decimal.Zero Then

                    If Not String.IsNullOrWhiteSpace(BOS.Params.IncomeAccount) Then
                        ' This assigns the property itself, so the fallback is kept on the
                        ' document. A blank income account, or one equal to the expenses
                        ' parameter, is replaced with Params.IncomeAccount.
                        If String.IsNullOrWhiteSpace(IncomeSyntAcc) OrElse IncomeSyntAcc.Trim = BOS.Params.ExpensesAccount.Trim() Then
                            IncomeSyntAcc = BOS.Params.IncomeAccount
                        End If
                    End If

                    ' The income analytic codes are copied only when analytics are on and the
                    ' income account carries them. The income partner code is used as entered,
                    ' whatever the account's partner flag.
                    If ParamAnalyticsCount <> 0 Then
                        If Not String.IsNullOrWhiteSpace(IncomeSyntAcc) Then
                            Dim LocalSyntAcc As AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(IncomeSyntAcc, True)
                            If Not LocalSyntAcc Is Nothing Then
                                If LocalSyntAcc.Ident Then
                                    'Do nothing
                                End If
                                If LocalSyntAcc.Analytic1 Then
                                    IncAccAnalyticGroup1 = Me.IncAccAnalyticGroup1
                                End If
                                If LocalSyntAcc.Analytic2 Then
                                    IncAccAnalyticGroup2 = Me.IncAccAnalyticGroup2
                                End If
                            End If
                        End If
                    End If

                    ' SummNCC carries the absolute amount and SummCurr is 0, so only the
                    ' national-currency value moves; "R" marks the operation that the
                    ' last-entries-date checks in Store look up.
                    Result.Add(New EntriesRow(Me) With {
                        .SyntAccountCodeDb = SyntAcc,
                        .PartCodeDb = If(WillBePartnerIncome, PartnerCode, ""),
                        .CurrCodeDb = CurrCode,
                        .Analytic1CodeDb = AnalyticGroup1,
                        .Analytic2CodeDb = AnalyticGroup2,
                        .SyntAccountCodeCr = IncomeSyntAcc,
                        .PartCodeCr = IncAccPartnerCode,
                        .Analytic1CodeCr = IncAccAnalyticGroup1,
                        .Analytic2CodeCr = IncAccAnalyticGroup2,
                        .CurrCodeCr = BOS.NCC,
                        .SummNCC = Math.Abs(CalculatedRevValue),
                        .SummCurr = 0,
                        .Comment = Comment,
                        .Op = "R",
                        .IsSystemGenerated = True
                        })
                Else
                    ' Mirror of the income fallback: a blank expense account, or one equal to the
                    ' income parameter, becomes Params.ExpensesAccount and is kept on the
                    ' document.
                    If Not String.IsNullOrWhiteSpace(BOS.Params.ExpensesAccount) Then
                        If String.IsNullOrWhiteSpace(ExpenseSyntAcc) OrElse ExpenseSyntAcc.Trim = BOS.Params.IncomeAccount.Trim() Then
                            ExpenseSyntAcc = BOS.Params.ExpensesAccount
                        End If
                    End If

                    ' Lookup is skipped for a blank code, so the partner code stays empty when no
                    ' expense account is available.
                    Dim ExpSyntAccRow As AccountsCacheRow = If(String.IsNullOrWhiteSpace(ExpenseSyntAcc), Nothing, BOS.Cache.Accounts.GetAccountByCode(ExpenseSyntAcc, True))
                    If ExpSyntAccRow IsNot Nothing AndAlso ExpSyntAccRow.Ident Then ExpAccPartnerCode = Me.ExpAccPartnerCode

                    ' Analytic codes, and the partner code again, are copied only when the expense
                    ' account carries the matching flag.
                    If ParamAnalyticsCount <> 0 Then
                        If Not String.IsNullOrWhiteSpace(ExpenseSyntAcc) Then
                            Dim LocalSyntAcc As AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(ExpenseSyntAcc, True)
                            If Not LocalSyntAcc Is Nothing Then
                                If LocalSyntAcc.Ident Then
                                    ExpAccPartnerCode = Me.ExpAccPartnerCode
                                End If
                                If LocalSyntAcc.Analytic1 Then
                                    ExpAccAnalyticGroup1 = Me.ExpAccAnalyticGroup1
                                End If
                                If LocalSyntAcc.Analytic2 Then
                                    ExpAccAnalyticGroup2 = Me.ExpAccAnalyticGroup2
                                End If
                            End If
                        End If
                    End If

                    ' Negative amount: debit the expense account in BOS.NCC and credit the
                    ' revalued account in CurrCode. For example, -35.20 posts 35.20 here while
                    ' Summ stays -35.20.
                    Result.Add(New EntriesRow(Me) With
                               {
                                   .SyntAccountCodeDb = ExpenseSyntAcc,
                                   .PartCodeDb = ExpAccPartnerCode,
                                   .Analytic1CodeDb = ExpAccAnalyticGroup1,
                                   .Analytic2CodeDb = ExpAccAnalyticGroup2,
                                   .CurrCodeDb = BOS.NCC,
                                   .SyntAccountCodeCr = SyntAcc,
                                   .PartCodeCr = If(WillBePartnerIncome, PartnerCode, ""),
                                   .CurrCodeCr = CurrCode,
                                   .Analytic1CodeCr = AnalyticGroup1,
                                   .Analytic2CodeCr = AnalyticGroup2,
                                   .SummNCC = Math.Abs(CalculatedRevValue),
                                   .SummCurr = 0,
                                   .Comment = Comment,
                                   .Op = "R",
                                   .IsSystemGenerated = True
                               })
                End If
            Else
                Throw New ASException(String.Format(Resources.Resources.RvlSumisZero, DocDate.FormatDDMMYY))
            End If
            ' Summ keeps the sign, so a loss shows as a negative document sum while the entry
            ' amount is positive.
            Summ = CalculatedRevValue
        Else
            Throw New ASException(Resources.Resources.ValidateEntrListIsEmpty, "Entries")
        End If

        Return Result
    End Function

    Public Overrides Function GenerateSystemEntries() As List(Of EntriesRow)
        Return InnerGenerateSystemEntries()
    End Function

    ''' <summary>
    ''' Copies every editable field onto a clone created without a number or ISN. Stored entries
    ''' follow only when Params.CopyDocumentEntries is on and the entries were manually edited;
    ''' otherwise the clone starts with none.
    ''' </summary>
    Protected Sub CopyDoc(ByVal clonedDoc As SyntAccRevaluation)
        With clonedDoc
            .DocDate = Me.DocDate
            .CurrCode = Me.CurrCode
            .SyntAcc = Me.SyntAcc

            .IncomeSyntAcc = Me.IncomeSyntAcc
            .ExpenseSyntAcc = Me.ExpenseSyntAcc

            .IncAccPartnerCode = Me.IncAccPartnerCode
            .IncAccAnalyticGroup1 = Me.IncAccAnalyticGroup1
            .IncAccAnalyticGroup2 = Me.IncAccAnalyticGroup2
            .ExpAccPartnerCode = Me.ExpAccPartnerCode
            .ExpAccAnalyticGroup1 = Me.ExpAccAnalyticGroup1
            .ExpAccAnalyticGroup2 = Me.ExpAccAnalyticGroup2

            .RoundDegree = Me.RoundDegree
            .PrevDayRate = Me.PrevDayRate

            .PartnerCode = Me.PartnerCode

            .AnalyticGroup1 = Me.AnalyticGroup1
            .AnalyticGroup2 = Me.AnalyticGroup2

            .Comment = Me.Comment

            ' Փաստաթղթի գործառնական գրառումները տեղափոխելու սկզբունքը - տե՛ս Բաժին#1 ATcode 6304
            If BOS.Params.CopyDocumentEntries Then
                If (Me.EntryState = EntryStates.ManualEdited) AndAlso (Me.GetStoredEntriesList.Count > 0) Then
                    For Each entry As EntriesRow In Me.GetStoredEntriesList
                        ' Each entry is cloned for clonedDoc so the copy belongs to the new
                        ' document rather than to this one.
                        .AddNewEntry(entry.Clone(clonedDoc))
                    Next
                End If
            End If

        End With
    End Sub


    ''' <summary>
    ''' Returns a one-element array holding the filled exchange object.
    ''' </summary>
    Public Overrides Function PrepareToExport() As QuataVik.Core.Exchange.ExchangeBase()
        Dim DocSyntAccRevaluation As New ExchAcc.SyntAccRevaluation()
        CopyDocForExport(DocSyntAccRevaluation)
        Return {DocSyntAccRevaluation}
    End Function

    ''' <summary>
    ''' Protected so PartnerRevaluation can pass its own exchange subtype and share this field
    ''' mapping.
    ''' </summary>
    Protected Sub CopyDocForExport(ByVal DocSyntAccRevaluation As ExchAcc.SyntAccRevaluation)
        With DocSyntAccRevaluation
            .DocumentDate = Me.DocDate
            .DocumentNumber = Me.DocNum

            .CurrencyCode = Me.CurrCode

            .SyntAcc = Me.SyntAcc

            .PartnerCode = Me.PartnerCode

            .Analytic1Code = Me.AnalyticGroup1
            .Analytic2Code = Me.AnalyticGroup2

            .IncomeSyntAcc = Me.IncomeSyntAcc
            .ExpenseSyntAcc = Me.ExpenseSyntAcc

            .IncomePartnerCode = Me.IncAccPartnerCode

            .IncomeAccAnalyticGroup1 = Me.IncAccAnalyticGroup1
            .IncomeAccAnalyticGroup2 = Me.IncAccAnalyticGroup2
            .ExpensePartnerCode = Me.ExpAccPartnerCode
            .ExpenseAccAnalyticGroup1 = Me.ExpAccAnalyticGroup1
            .ExpenseAccAnalyticGroup2 = Me.ExpAccAnalyticGroup2

            .RoundDegree = Me.RoundDegree
            .PrevDayRate = Me.PrevDayRate

            .Comment = Me.Comment

            .IsDraft = Me.IsDraftOrDeleted
            .IsDeleted = Me.IsDeleted

            ' Marked true for either system-generated state; manual entries are exported
            ' separately through GetManualEntriesList.
            .DocHasSystemEntries = EntryState.Inlist(EntryStates.SystemGenerated_Draft, EntryStates.SystemGenerated_Processed)
            .ManualEntriesList = Me.GetManualEntriesList
        End With
    End Sub

End Class
