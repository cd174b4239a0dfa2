' Extends MTIncome into an income document that adds a department, a responsible-person code and
' its own income type, and turns the document into system accounting entries. FillBody and
' ParseBody carry the extra fields through the document body. In convert mode, ParseBody also
' fills in a missing income type or VAT type and resolves the responsible person's code into
' EmplIDRespIn. Store insists on a VAT type for non-draft type "1" documents before passing on to
' the base. GenerateSystemEntries builds per-row entries with a rounding correction, plus optional
' VAT, prepayment and off-balance entries.
Imports QuataVik.Core
Imports QuataVik.Core.DateExtension
Imports QuataVik.Core.DecimalExtension
Imports QuataVik.Core.StringExtension
Imports QuataVik.Core.ShortExtensions

Public Class QWIncome : Inherits MTIncome


#Region "Properties"

    Public Property Department As String = ""
    ''' <summary>
    ''' Not written to the body by FillBody; GettingCodesFromIdentifiers fills it from EmplIDRespIn
    ''' and GettingIdentifiersFromCodes maps it back.
    ''' </summary>
    Public Property ResponsePersonCode As String = ""

    ''' <summary>
    ''' 1 - επί απαίτησης και με τιμολόγιο
    ''' 2 - επί απαιτήσεως και χωρίς τιμολόγιο
    ''' 3 - με τιμολόγιο και επιστροφή
    ''' 4 - Εσοδα από διαφορές αποθήκης
    ''' </summary>
    Public Property QWIncomeType As String = ""

#End Region

#Region "Constructors & Overrides"

    Sub New(ByVal BOS As BusinessObjectsServer)
        Me.New(BOS, Guid.Empty)
    End Sub

    Sub New(ByVal BOS As BusinessObjectsServer, ByVal ISN As Guid)
        MyBase.New(BOS)

        ' The default is set before Load, so a loaded document's stored type replaces it.
        QWIncomeType = "1"

        If Not ISN = Guid.Empty Then
            Load(ISN)
        End If
    End Sub

#Region "DocumentFields Operations"
    Protected Overrides Sub FillBody(bodyWriter As DocumentBodyWriter)
        ' The base type is blanked before the base writes the body, so this document stores its
        ' classification only under QWIncomeType.
        MTIncomeType = ""
        MyBase.FillBody(bodyWriter)

        ' ResponsePersonCode is not written here; the person is kept through EmplIDRespIn.
        bodyWriter.WriteString("Department", Department)
        bodyWriter.WriteString("QWIncomeType", QWIncomeType)
    End Sub

    Protected Overrides Sub ParseBody(ByVal bodyReader As DocumentBodyReader)
        MyBase.ParseBody(bodyReader)

        With bodyReader
            Department = .GetString("Department")
            QWIncomeType = .GetString("QWIncomeType")


            ' Convert mode fills gaps in incoming data. A type "1" record with no VAT type becomes
            ' type "4" when SummVAT is 0; for example, SummVAT 12.50 keeps type "1" and gets
            ' VATType "1" instead.
            If BOS.ConvertMode Then
                If SummVAT = 0 AndAlso VATType.Trim() = "" AndAlso QWIncomeType = "1" Then
                    QWIncomeType = "4"
                ElseIf VATType.Trim = "" AndAlso QWIncomeType = "1" Then
                    VATType = "1"
                End If

                ' Converted data supplies the code under the key "ResponsPerson", which is then
                ' resolved to EmplIDRespIn on the next line.
                ResponsePersonCode = .GetString("ResponsPerson")

                GettingIdentifiersFromCodes()

            End If

        End With
    End Sub

    Protected Overrides Sub GettingCodesFromIdentifiers()
        MyBase.GettingCodesFromIdentifiers()
        ' Runs after the base mapping so the responsible person's code follows the current
        ' EmplIDRespIn.
        ResponsePersonCode = GetEmployeeCodeFromEmployeeID(BOS, EmplIDRespIn)
    End Sub

    Public Overrides Sub Store(ByVal sr As StoreRequest)

        If Not BOS.ConvertMode Then
            ' Drafts and convert mode skip this check; any other type "1" document must have a
            ' non-blank VAT type or the store is aborted with an exception.
            If Not sr.MakeDraft AndAlso QWIncomeType = "1" AndAlso String.IsNullOrWhiteSpace(VATType) Then
                Throw New ASException(String.Format(Resources.Resources.VATcalctypeIsRequired, Core.Resources.AAH, Resources.Resources.QWInputType, Resources.Resources.FromSuplyerWithInvoice))
            End If
        End If


        MyBase.Store(sr)

    End Sub

    Protected Overrides Sub GettingIdentifiersFromCodes()
        MyBase.GettingIdentifiersFromCodes()
        ' Inverse of GettingCodesFromIdentifiers: turns ResponsePersonCode back into the employee
        ' identifier.
        EmplIDRespIn = GetEmployeeIDFromEmployeeCode(BOS, ResponsePersonCode)
    End Sub

#End Region

    Friend Overrides Function Clone() As Document
        ' The new instance starts with type "1" from the constructor; CopyDoc copies the base
        ' fields and the lines below overwrite the defaults with this document's own fields.
        Dim S As New QWIncome(BOS)
        CopyDoc(S)

        S.Department = Department
        S.ResponsePersonCode = ResponsePersonCode
        S.QWIncomeType = QWIncomeType

        Return S
    End Function

    ''' <summary>
    ''' Returns an empty list when MTList has no rows. Otherwise each row credits the partner
    ''' account, VAT rows are appended after compaction, and then prepayment and off-balance entries
    ''' may follow.
    ''' </summary>
    Public Overrides Function GenerateSystemEntries() As List(Of EntriesEngine.EntriesRow)
        Dim ListToSave As New List(Of EntriesEngine.EntriesRow)

        'Δεύτερη λίστα για τυχόν εγγραφές με ΦΠΑ
        Dim ListVATToSave As New List(Of EntriesEngine.EntriesRow)
        Dim Acc, PartnerAcc As Directories.AccountsCacheRow

        ' SummNCC is one row's rounded national amount and CumSummNCC the sum of those. TotSummNCC
        ' holds the unrounded document-currency total, which later also serves as the cap for the
        ' prepayment currency amount.
        Dim SummNCC As Decimal = 0, CumSummNCC As Decimal = 0, TotSummNCC As Decimal = 0, CorrSummNCC As Decimal = 0

        ' The partner's analytic groups are used only when the partner account has the matching
        ' analytic flag.
        Dim PartnerAnGr1 As String = "", PartnerAnGr2 As String = ""
        PartnerAcc = BOS.Cache.Accounts.GetAccountByCode(PartnerSyntAcc.Trim, True)
        If PartnerAcc IsNot Nothing Then
            If PartnerAcc.Analytic1 Then
                PartnerAnGr1 = AnalyticGroup1
            End If
            If PartnerAcc.Analytic2 Then
                PartnerAnGr2 = AnalyticGroup2
            End If
        End If
        Dim VATSyntAcc, OffBalanceAccSyntAcc As String


        Dim AmountNetVAT, defaultAmountNetVat As Decimal

        If MTList.Count Then
            For Each Spec As MTIncomeSpecificationRow In MTList
                With Spec
                    ' The gross-up or strip applies only to rows flagged VAT. With the VAT
                    ' included in cost and VATType "1", the VAT is added; without it and with
                    ' VATType "2", the VAT is taken off.
                    If IncludeVATInCost AndAlso VATType = "1" AndAlso .VAT Then
                        AmountNetVAT = .Summa + BOS.CS.CalcVATAmountByType(.Summa, VATType, 2)
                    ElseIf Not IncludeVATInCost AndAlso VATType = "2" AndAlso .VAT Then
                        AmountNetVAT = .Summa - BOS.CS.CalcVATAmountByType(.Summa, VATType, 2)
                    Else
                        AmountNetVAT = .Summa

                    End If

                    ' Each row is converted on its own as amount × rate / base, rounded to 2
                    ' places.
                    SummNCC = (AmountNetVAT * CurrExChngRate / CurrExChngBase).RoundAs(2)
                    CumSummNCC += SummNCC
                    TotSummNCC += AmountNetVAT

                    ' On the last row the rounding drift is computed. For example, two rows of
                    ' 1.00 at rate 1, base 3 give 0.33 + 0.33 = 0.66, but the total 2.00 converts
                    ' to 0.67. The 0.01 correction goes to the last row only, since CorrSummNCC
                    ' stays 0 before it.
                    If Spec Is MTList(MTList.Count - 1) Then
                        CorrSummNCC = (TotSummNCC * CurrExChngRate / CurrExChngBase).RoundAs(2) - CumSummNCC
                    End If

                    Acc = BOS.Cache.Accounts.GetAccountByCode(.SyntAcc.Trim, True)

                    ' The debit is in the national currency and the credit in the document
                    ' currency. SummCurr keeps the document-currency amount, and the partner code
                    ' is filled only for an account with the Ident flag.
                    ListToSave.Add(New EntriesEngine.EntriesRow(Me) With {
                                    .SyntAccountCodeDb = Spec.SyntAcc.Trim,
                                    .PartCodeDb = "",
                                    .Analytic1CodeDb = If(Acc IsNot Nothing AndAlso Acc.Analytic1, AnalyticGroup1, ""),
                                    .Analytic2CodeDb = If(Acc IsNot Nothing AndAlso Acc.Analytic2, AnalyticGroup2, ""),
                                    .CurrCodeDb = BOS.NCC(),
                                    .SyntAccountCodeCr = PartnerSyntAcc.Trim,
                                    .PartCodeCr = If(PartnerAcc IsNot Nothing AndAlso PartnerAcc.Ident, PartnerCode.Trim, ""),
                                    .Analytic1CodeCr = PartnerAnGr1,
                                    .Analytic2CodeCr = PartnerAnGr2,
                                    .CurrCodeCr = CurrCode,
                                    .SummNCC = SummNCC + CorrSummNCC,
                                    .SummCurr = AmountNetVAT,
                                    .Comment = Comment,
                                    .Op = "M",
                                    .IsSystemGenerated = True
                                })
                End With
            Next

            ' Holds the rounded national total of the rows, without the last-row correction and
            ' before any VAT is added; the off-balance entry uses it.
            defaultAmountNetVat = CumSummNCC

            ' A separate VAT entry is made only when VAT is not in cost, the type is "1", VATType
            ' is "1" or "2" and SummVAT is positive.
            If Not IncludeVATInCost AndAlso QWIncomeType = "1" AndAlso VATType.Inlist("1", "2") AndAlso SummVAT > 0 Then
                VATSyntAcc = BOS.Params.DbVATAccount

                Acc = BOS.Cache.Accounts.GetAccountByCode(VATSyntAcc, True)

                ' The partner code goes on the VAT debit side only if the VAT account has the
                ' Ident flag.
                Dim VATPartCode = If(Acc IsNot Nothing AndAlso Acc.Ident, PartnerCode.Trim, "")

                ' The VAT amount is added into both running totals, so the prepayment cap below
                ' includes VAT. No rounding correction is applied to it.
                AmountNetVAT = SummVAT
                SummNCC = (AmountNetVAT * CurrExChngRate / CurrExChngBase).RoundAs(2)
                TotSummNCC += AmountNetVAT
                CumSummNCC += SummNCC

                ListVATToSave.Add(New EntriesEngine.EntriesRow(Me) With {
                                    .SyntAccountCodeDb = VATSyntAcc.Trim,
                                    .PartCodeDb = VATPartCode,
                                    .Analytic1CodeDb = If(Acc IsNot Nothing AndAlso Acc.Analytic1, AnalyticGroup1, ""),
                                    .Analytic2CodeDb = If(Acc IsNot Nothing AndAlso Acc.Analytic2, AnalyticGroup2, ""),
                                    .CurrCodeDb = BOS.NCC(),
                                    .SyntAccountCodeCr = PartnerSyntAcc.Trim,
                                    .PartCodeCr = If(PartnerAcc IsNot Nothing AndAlso PartnerAcc.Ident, PartnerCode.Trim, ""),
                                    .Analytic1CodeCr = PartnerAnGr1,
                                    .Analytic2CodeCr = PartnerAnGr2,
                                    .CurrCodeCr = CurrCode,
                                    .SummNCC = SummNCC,
                                    .SummCurr = AmountNetVAT,
                                    .Comment = Comment,
                                    .Op = "M",
                                    .IsSystemGenerated = True
                                })

            End If


            ' Each list is passed to CompactEntries on its own, and the VAT rows are appended only
            ' afterwards, so they end up after the row entries.
            CompactEntries(ListToSave)


            CompactEntries(ListVATToSave)

            For Each VATListRow In ListVATToSave
                ListToSave.Add(VATListRow)
            Next


            '---------------εισπραξη προπληρωμης------------------
            If Not String.IsNullOrWhiteSpace(PartnerSyntAcc) AndAlso Not String.IsNullOrWhiteSpace(PrePaymentSyntAcc) Then
                ' Offsetting needs two different accounts, both found in the cache, with the same
                ' Ident flag (Not Xor is true only when both flags are equal).
                If PartnerSyntAcc <> PrePaymentSyntAcc Then
                    Acc = BOS.Cache.Accounts.GetAccountByCode(PartnerSyntAcc, True)
                    Dim PrePaymentAcc = BOS.Cache.Accounts.GetAccountByCode(PrePaymentSyntAcc, True)
                    If Acc IsNot Nothing AndAlso PrePaymentAcc IsNot Nothing AndAlso Not (Acc.Ident Xor PrePaymentAcc.Ident) Then

                        Dim RemCurr As Decimal = 0, RemNCC As Decimal = 0
                        ' If the accounts have the Ident flag but PartnerCode is blank, neither
                        ' branch runs. RemCurr stays 0 and no prepayment entry is made.
                        If PrePaymentAcc.Ident AndAlso Not String.IsNullOrWhiteSpace(PartnerCode) Then
                            Dim PartnerCacheRow = BOS.Cache.Partners.GetPartnerByCode(PartnerCode, True)

                            ' A stored, non-draft document takes the ForAccNetting variant, which
                            ' also receives this document's ISN.
                            If StoredInDb AndAlso Not IsDraftOrDeleted Then
                                BOS.CS.GetRemByPartnerForAccNetting(PrePaymentSyntAcc, PartnerCacheRow.PartID, CurrCode, DocDate, ISN, RemCurr, RemNCC)
                            Else
                                BOS.CS.GetRemByPartner(PrePaymentSyntAcc, PartnerCacheRow.PartID, CurrCode, DocDate, RemCurr, RemNCC)

                            End If



                        ElseIf Not PrePaymentAcc.Ident Then

                            If StoredInDb AndAlso Not IsDraftOrDeleted Then
                                BOS.CS.GetRemByAccountForAccNetting(PrePaymentSyntAcc, CurrCode, DocDate, ISN, RemCurr, RemNCC)

                            Else
                                BOS.CS.GetRemByAccount(PrePaymentSyntAcc, CurrCode, DocDate, RemCurr, RemNCC)

                            End If
                        End If
                        ' Only a positive remainder is offset. Each amount is capped at this
                        ' document's totals; for example, RemCurr 300 against a total of 500 gives
                        ' 300, while RemCurr 800 gives 500.
                        If RemCurr > 0 Then
                            ListToSave.Add(New EntriesEngine.EntriesRow(Me) With {
                                            .SyntAccountCodeDb = PartnerSyntAcc.Trim,
                                            .PartCodeDb = If(Acc.Ident, PartnerCode.Trim, ""),
                                            .Analytic1CodeDb = PartnerAnGr1,
                                            .Analytic2CodeDb = PartnerAnGr2,
                                            .CurrCodeDb = CurrCode,
                                            .SyntAccountCodeCr = PrePaymentSyntAcc.Trim,
                                            .PartCodeCr = If(PrePaymentAcc.Ident, PartnerCode.Trim, ""),
                                            .Analytic1CodeCr = If(PrePaymentAcc.Analytic1, AnalyticGroup1, ""),
                                            .Analytic2CodeCr = If(PrePaymentAcc.Analytic2, AnalyticGroup2, ""),
                                            .CurrCodeCr = CurrCode,
                                            .SummNCC = If(Math.Abs(RemNCC) < CumSummNCC + CorrSummNCC, Math.Abs(RemNCC), CumSummNCC + CorrSummNCC),
                                            .SummCurr = If(Math.Abs(RemCurr) < TotSummNCC, Math.Abs(RemCurr), TotSummNCC),
                                            .Comment = Comment,
                                            .Op = "M",
                                            .IsSystemGenerated = True
                                        })

                        End If
                    End If

                End If

            End If

            'εγγρ εκτος ισολ 
            OffBalanceAccSyntAcc = BOS.Params.OffBalanceCorAcc
            Dim OffBAcc As String = BOS.Params.QWOffBalanceAcc
            Acc = BOS.Cache.Accounts.GetAccountByCode(OffBAcc, True)
            ' PartnerAcc is reused here for the off-balance credit account, so the partner's
            ' account is not consulted past this point.
            PartnerAcc = BOS.Cache.Accounts.GetAccountByCode(OffBalanceAccSyntAcc, True)

            ' The entry is made when either parameter is set. Both sides use the national
            ' currency, and the same amount fills SummNCC and SummCurr.
            If OffBAcc <> "" OrElse OffBalanceAccSyntAcc <> "" Then
                ListToSave.Add(New EntriesEngine.EntriesRow(Me) With {
                                            .SyntAccountCodeDb = OffBAcc,
                                            .PartCodeDb = "",
                                            .Analytic1CodeDb = If(Acc IsNot Nothing AndAlso Acc.Analytic1, AnalyticGroup1, ""),
                                            .Analytic2CodeDb = If(Acc IsNot Nothing AndAlso Acc.Analytic2, AnalyticGroup2, ""),
                                            .CurrCodeDb = BOS.NCC(),
                                            .SyntAccountCodeCr = OffBalanceAccSyntAcc,
                                            .PartCodeCr = "",
                                            .Analytic1CodeCr = If(PartnerAcc IsNot Nothing AndAlso PartnerAcc.Analytic1, AnalyticGroup1, ""),
                                            .Analytic2CodeCr = If(PartnerAcc IsNot Nothing AndAlso PartnerAcc.Analytic2, AnalyticGroup2, ""),
                                            .CurrCodeCr = BOS.NCC(),
                                            .SummNCC = defaultAmountNetVat,
                                            .SummCurr = defaultAmountNetVat,
                                            .Comment = Comment,
                                            .Op = "M",
                                            .IsSystemGenerated = True
                                        })
            End If
        End If

        Return ListToSave
    End Function


    ''' <summary>
    ''' Checks every pair of distinct row objects. The first two rows with the same trimmed MTCode
    ''' and equal Cost raise an exception naming that code and cost against "MTList".
    ''' </summary>
    Protected Overrides Sub ValidateRepeatedRows()
        ' CheckForRepeatedPairs
        Dim mtc As String
        Dim c As Decimal
        For Each mt As MTIncomeSpecificationRow In MTList
            mtc = mt.MTCode.Trim
            c = mt.Cost
            For Each mti As MTIncomeSpecificationRow In MTList
                If mt IsNot mti AndAlso mtc = mti.MTCode.Trim AndAlso c = mti.Cost Then
                    Throw New ASException(String.Format(Resources.Resources.ValidateMtINcomeAcc, mtc, c.ToString), "MTList")
                End If
            Next
        Next

    End Sub

#End Region

#Region "Export"

    ''' <summary>
    ''' Maps the document onto one exchange object and returns it as a single-element array.
    ''' ResponsePersonCode is exported as EmployeeCode, and each row's Cost becomes Price.
    ''' </summary>
    Public Overrides Function PrepareToExport() As Core.Exchange.ExchangeBase()
        Dim res As New Exchange.QWIncome


        With res

            .DocumentNumber = DocNum
            .PartnerName = PartnerName
            .DocumentDate = DocDate
            .Department = Department
            .EmployeeCode = ResponsePersonCode
            .Comment = Comment
            .CurrencyCode = CurrCode
            .CurrencyExchangeRate = CurrExChngRate
            .CurrencyExchangeBase = CurrExChngBase
            .PartnerCode = PartnerCode
            .PartnerAccount = PartnerSyntAcc
            .PrePaymentAccount = PrePaymentSyntAcc
            .AnalyticGroup1 = AnalyticGroup1
            .AnalyticGroup2 = AnalyticGroup2
            .InvoiceNumber = InvoiceNumber
            .InvoiceDate = InvoiceDate
            .AmountVAT = SummVAT
            .Trust = Trust
            .Mediator = Mediator
            .Machine = Machine
            .ChiefAccountant = Chief
            .Allower = Allower
            .Response = Response
            .IncomeType = QWIncomeType
            .VATType = VATType
            .IncludeVATInCost = IncludeVATInCost

            .Specification = New List(Of Exchange.MTIncomeSpecificationRow)
            For Each sr In MTList
                .Specification.Add(New Exchange.MTIncomeSpecificationRow With {
                                   .Code = sr.MTCode,
                                    .Quantity = sr.Quantity,
                                    .Price = sr.Cost,
                                    .VAT = sr.VAT,
                                    .Amount = sr.Summa,
                                    .Account = sr.SyntAcc
                                    })

            Next

            .ISN = ISN.ToString
            ' IsDraftOrDeleted drives the draft flag, so a deleted document is exported with
            ' IsDraft set as well as IsDeleted.
            .IsDraft = IsDraftOrDeleted
            .IsDeleted = IsDeleted
            ' True only when EntryState is one of the two system-generated states, processed or
            ' draft.
            .DocHasSystemEntries = CShort(EntryState).Inlist(EntryStates.SystemGenerated_Processed, EntryStates.SystemGenerated_Draft)
            .ManualEntriesList = GetManualEntriesList()
        End With

        Return {res}
    End Function


#End Region

End Class
