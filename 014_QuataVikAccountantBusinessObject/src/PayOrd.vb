' Represents a payment order document that stores payer, receiver, amounts and dates in a keyed
' document body and posts at most one system accounting entry. FillBody and ParseBody must use the
' same keys; ParseBody also reshapes data in convert mode and in upgrade mode. Store checks the
' fields, may rebuild entries through GenerateSystemEntries, and then hands off to the base class.
' Outside convert mode, the two Getting methods keep PaymentAim mirrored with Comment and
' ReceiverName mirrored with PartnerName. Clone and PrepareToExport copy the same fields into a
' new document and into an exchange object.
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.Directories

Public Class PayOrd
    Inherits Document

#Region "Properties"
    Public Property PayerName As String = ""
    Public Property PayerSettlAcc As String = ""
    Public Property PayerTaxCode As String = ""
    Public Property ReceiverName As String = ""
    Public Property ReceiverSettlAcc As String = ""
    Public Property ReceiverTaxCode As String = ""
    Public Property PaymentAim As String = ""
    ''' <summary>
    ''' Pairs with the base Summ. In generated entries it feeds the entry's SummNCC, while Summ
    ''' feeds SummCurr.
    ''' </summary>
    Public Property SummNCC As Decimal = 0D

    Public Property CorrSyntAcc As String = ""
    ''' <summary>
    ''' Nullable. When set, Store rejects a date earlier than DocDate unless the document is saved
    ''' as a draft.
    ''' </summary>
    Public Property TransDate As Date?
    ''' <summary>
    ''' Resolved to and from the base PartnerID by GettingIdentifiersFromCodes and
    ''' GettingCodesFromIdentifiers.
    ''' </summary>
    Public Property PartnerCode As String = ""
#End Region

#Region "Construction"
    Public Sub New(ByVal BOS As BusinessObjectsServer)
        ' Passing Nothing gives Guid.Empty, so the new constructor call skips Load and leaves an
        ' unsaved document.
        Me.New(BOS, Nothing)
    End Sub
    Public Sub New(ByVal BOS As BusinessObjectsServer, ByVal mISN As System.Guid)
        MyBase.New(BOS, True, "")
        ' Nothing compared with a Guid means Guid.Empty, so only a non-empty ISN triggers Load.
        If mISN <> Nothing Then
            Load(mISN)
        End If
    End Sub
#End Region

#Region "CRUD"
    ''' <summary>
    ''' ReceiverName, PaymentAim and PartnerCode are not written here. Outside convert mode,
    ''' GettingCodesFromIdentifiers fills them from PartnerName, Comment and PartnerID.
    ''' </summary>
    Protected Overrides Sub FillBody(bodyWriter As DocumentBodyWriter)
        CommonFillBody(bodyWriter)
        bodyWriter.WriteString("PayerAcc", PayerSettlAcc)
        bodyWriter.WriteString("Payer", PayerName)
        bodyWriter.WriteString("TaxCode", PayerTaxCode)

        bodyWriter.WriteString("ReceiverAcc", ReceiverSettlAcc)
        bodyWriter.WriteString("ReceiverTaxCode", ReceiverTaxCode)
        bodyWriter.WriteDecimal("SummaNCC", SummNCC)
        bodyWriter.WriteString("AccCorr", CorrSyntAcc)
        bodyWriter.WriteDate("TransDate", TransDate)
    End Sub

    Protected Overrides Sub ParseBody(bodyReader As DocumentBodyReader)
        CommonParseBody(bodyReader)
        With bodyReader
            PayerSettlAcc = .GetString("PayerAcc")
            PayerName = .GetString("Payer")
            PayerTaxCode = .GetString("TaxCode")
            ReceiverSettlAcc = .GetString("ReceiverAcc")
            ReceiverTaxCode = .GetString("ReceiverTaxCode")
            SummNCC = .GetDecimal("SummaNCC")
            CorrSyntAcc = .GetString("AccCorr")
            TransDate = .GetDate("TransDate")
            ' Convert mode reads the keys Curr, Partner, Receiver and Comment, which FillBody
            ' never writes.
            If BOS.ConvertMode Then
                CurrCode = .GetString("Curr")
                PartnerCode = .GetString("Partner")
                ReceiverName = .GetString("Receiver")
                PaymentAim = .GetString("Comment")
                ' Compares trimmed values, so a difference only in surrounding spaces keeps the
                ' existing PartnerName.
                If ReceiverName.Trim <> PartnerName.Trim Then
                    PartnerName = ReceiverName
                End If
                If PaymentAim.Trim <> Comment.Trim Then
                    Comment = PaymentAim
                End If
                ' Resolves PartnerID from the PartnerCode just read. In convert mode it leaves
                ' Comment and PartnerName untouched.
                GettingIdentifiersFromCodes()
                Dim en = New EntriesEngine(BOS, Me, False)
                ' When stored entries exist, their engine's TransDate replaces the date read from
                ' the body.
                If en.GetStoredEntriesList.Count <> 0 Then
                    TransDate = en.TransDate
                End If
            ElseIf BOS.UpgradeMode Then
                ' The CInt result is narrowed to Short. Only the value 603 triggers the fixes
                ' below.
                Dim DBVersion As Short = CInt(BOS.CoreParams.DBVersion)
                If DBVersion = 603 Then
                    CurrCode = .GetString("Curr")
                    If CurrCode = BOS.NCC Then
                        ' For a national-currency document, a zero SummNCC is filled from a
                        ' nonzero Summ; for example, Summ 200 and SummNCC 0 give SummNCC 200.
                        If SummNCC = 0 AndAlso Summ <> 0 Then
                            SummNCC = Summ
                        End If
                    Else
                        ' Stays Created when the log has no row for this document.
                        Dim op As DocumentLogOp = DocumentLogOp.Created
                        Using cmd As New SqlClient.SqlCommand
                            cmd.Connection = BOS.Connection
                            ' Takes only the newest log row for this document, ordered by fDATE.
                            cmd.CommandText = " SELECT TOP(1) fOP  FROM DOCUMENTSLOG WHERE fISN = @ISN  ORDER by fDATE DESC "
                            With cmd
                                .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
                                Using reader = .ExecuteReader
                                    With reader
                                        If .Read Then
                                            ' The byte in fOP is assigned directly as a
                                            ' DocumentLogOp value.
                                            op = .GetByte(.GetOrdinal("fOP"))
                                        End If
                                    End With
                                End Using
                            End With
                        End Using
                        ' Unless the latest log operation is Created, a nonzero SummNCC is swapped
                        ' with Summ; for example SummNCC 150 and Summ 100 become SummNCC 100 and
                        ' Summ 150. Decimal Nothing is 0, so a zero SummNCC is left alone.
                        If op <> DocumentLogOp.Created Then
                            Dim s As Decimal = SummNCC
                            If s <> Nothing Then
                                SummNCC = Summ
                                Summ = s
                            End If
                        End If
                    End If
                End If
            End If
        End With
    End Sub

    Protected Overrides Sub GettingCodesFromIdentifiers()
        PartnerCode = GetPartnerCodeFromPartnerID(BOS, PartnerID, Nothing)
        If BOS.ConvertMode = False Then
            PaymentAim = Comment
            ReceiverName = PartnerName
        End If
    End Sub

    Protected Overrides Sub GettingIdentifiersFromCodes()
        PartnerID = GetPartnerIDFromPartnerCode(BOS, PartnerCode, Nothing)
        If BOS.ConvertMode = False Then
            Comment = PaymentAim
            PartnerName = ReceiverName
        End If
    End Sub


    ''' <summary>
    ''' Steps run in this order: strip illegal characters, validate, optionally rebuild the entries,
    ''' then store through the base class unless ProcessStoreMode handles the request. Convert mode
    ''' skips all validation.
    ''' </summary>
    Public Overrides Sub Store(ByVal sr As StoreRequest)
        RemoveIllegalChars()
        If Not BOS.ConvertMode Then
            ' Runs for drafts too. The field checks below apply only when MakeDraft is false.
            BOS.CS.CheckWorkingPeriod(DocDate, True, "Date")
            If Not sr.MakeDraft Then
                If String.IsNullOrWhiteSpace(DocNum) Then
                    Throw New ASException(String.Format(QuataVik.Core.Resources.FieldIsEmpty, QuataVik.Core.Resources.DocNumber, NameOf(DocNum)))
                End If

                If String.IsNullOrWhiteSpace(ReceiverSettlAcc) Then
                    Throw New ASException(BusinessObjects.Resources.Resources.ReceivedAccEmpty, NameOf(ReceiverSettlAcc))
                End If

                If String.IsNullOrWhiteSpace(PayerName) Then
                    Throw New ASException(String.Format(QuataVik.Core.Resources.FieldIsEmpty, QuataVik.Core.Resources.PayerName, NameOf(PayerName)))
                End If

                ' Under Armenian localization, the trimmed payer and receiver accounts must
                ' differ. The receiver account must also be numeric once hyphens are removed, so
                ' "1234-5678" passes and "12A4" fails.
                If SettingsHelper.Localization = Localizations.Armenia Then
                    If PayerSettlAcc.Trim = ReceiverSettlAcc.Trim Then
                        Throw New ASException(BusinessObjects.Resources.Resources.DecCrAccMustNotBeSame, NameOf(ReceiverSettlAcc))
                    End If
                    If Not IsNumeric(Replace(ReceiverSettlAcc, "-", "")) Then
                        Throw New ASException(BusinessObjects.Resources.Resources.InvalidRecAccKey, NameOf(ReceiverSettlAcc))
                    End If

                End If

                ' A TransDate equal to DocDate passes.
                If TransDate.HasValue AndAlso TransDate < DocDate Then
                    Throw New ASException(BusinessObjects.Resources.Resources.PayOrdValidateDateTrans, NameOf(TransDate))
                End If

                If Not String.IsNullOrWhiteSpace(CorrSyntAcc) Then
                    ' A non-blank CorrSyntAcc must exist in the accounts cache and be a leaf
                    ' account, meaning not an accumulating one.
                    Dim tmpAcc As AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(CorrSyntAcc, True)
                    If tmpAcc Is Nothing Then
                        Throw New ASException(String.Format(BusinessObjects.Resources.Resources.AccNotExist, CorrSyntAcc.Trim), NameOf(CorrSyntAcc))
                    End If
                    If tmpAcc.Leaf = False Then
                        Throw New ASException(String.Format(BusinessObjects.Resources.Resources.ErrEntEnAccIsAccumulate, CorrSyntAcc.Trim), NameOf(CorrSyntAcc))
                    End If
                End If
            End If
        End If

        ' SetNewEntryList runs before the rows are added, so the regenerated rows replace the
        ' current entry list rather than adding to it.
        If sr.RegenerateEntries AndAlso ValidateOnRegenerateSystemEntries(sr) Then
            Dim entriesList As List(Of EntriesEngine.EntriesRow) = GenerateSystemEntries()
            SetNewEntryList()
            For Each entriesRow As EntriesEngine.EntriesRow In entriesList
                AddNewEntry(entriesRow)
            Next
        End If

        If Not ProcessStoreMode(sr) Then
            MyBase.Store(sr)
        End If
    End Sub


    ''' <summary>
    ''' Builds a fresh unsaved PayOrd. DocNum is not copied.
    ''' </summary>
    Friend Overrides Function Clone() As Document
        Dim newDoc As New PayOrd(BOS)
        With newDoc
            .DocDate = DocDate
            .CorrSyntAcc = CorrSyntAcc
            .PayerName = PayerName
            .PayerSettlAcc = PayerSettlAcc
            .PayerTaxCode = PayerTaxCode
            .ReceiverName = ReceiverName
            .ReceiverSettlAcc = ReceiverSettlAcc
            .ReceiverTaxCode = ReceiverTaxCode
            .PaymentAim = PaymentAim
            .CurrCode = CurrCode
            .Summ = Summ
            .SummNCC = SummNCC
            .PartnerCode = PartnerCode
            .TransDate = TransDate
            .AnalyticGroup1 = AnalyticGroup1
            .AnalyticGroup2 = AnalyticGroup2
            ' Entries are copied only when the parameter allows it, the entries were edited by
            ' hand, and at least one exists. Each row is cloned against newDoc so it belongs to
            ' the copy.
            If BOS.Params.CopyDocumentEntries AndAlso
             EntryState = EntryStates.ManualEdited AndAlso
             GetStoredEntriesList.Count > 0 Then
                For Each entriesRow As EntriesEngine.EntriesRow In GetStoredEntriesList
                    .AddNewEntry(entriesRow.Clone(newDoc))
                Next
            End If
        End With
        Return newDoc
    End Function
#End Region

#Region "Exchange"
    ''' <summary>
    ''' Returns a one-element array holding the exchange form of this order together with its manual
    ''' entries.
    ''' </summary>
    Public Overrides Function PrepareToExport() As QuataVik.Core.Exchange.ExchangeBase()
        Dim dox As New Exchange.PayOrd
        With dox
            .DocumentDate = DocDate
            .DocumentNumber = DocNum
            .CorrSyntAcc = CorrSyntAcc

            .PayerName = PayerName
            .PayerSettlementAccount = PayerSettlAcc
            .PayerTaxCode = PayerTaxCode
            .ReceiverName = ReceiverName
            .ReceiverSettlementAccount = ReceiverSettlAcc
            .ReceiverTaxCode = ReceiverTaxCode

            .CurrencyCode = CurrCode
            .Amount = Summ
            .AmountNCC = SummNCC
            .PartnerCode = PartnerCode
            .PaymentAim = PaymentAim
            .AnalyticGroup1 = AnalyticGroup1
            .AnalyticGroup2 = AnalyticGroup2

            .TransactionDate = TransDate
            ' IsDraft takes IsDraftOrDeleted, so a deleted document is also exported as a draft.
            .IsDraft = IsDraftOrDeleted
            .IsDeleted = IsDeleted
            ' True for both the draft and the processed system-generated entry states.
            .DocHasSystemEntries = (EntryState).Inlist(EntryStates.SystemGenerated_Draft, EntryStates.SystemGenerated_Processed)
            .ManualEntriesList = GetManualEntriesList()
        End With
        Return {dox}
    End Function
#End Region

    ''' <summary>
    ''' The credit account comes from the bank account that matches PayerSettlAcc and CurrCode. If
    ''' none is found, the code falls back to BOS.Params.SettlAccount, which may itself be blank.
    ''' </summary>
    Public Overrides Function GenerateSystemEntries() As List(Of EntriesEngine.EntriesRow)
        Dim tmpAcc As AccountsCacheRow
        Dim SyntAcc As String = ""
        If String.IsNullOrWhiteSpace(PayerSettlAcc) = False Then
            Dim acc_In_bank As AccountInBanksRow = BOS.Cache.AccountInBanks.GetAccountInBankBySettlementAccount(PayerSettlAcc, CurrCode)
            If acc_In_bank IsNot Nothing Then
                SyntAcc = acc_In_bank.SyntAcc
            End If
        End If
        If String.IsNullOrWhiteSpace(SyntAcc) Then
            SyntAcc = BOS.Params.SettlAccount
        End If
        Dim entriesList As New List(Of EntriesEngine.EntriesRow)
        ' In the public sector no entry is built, and an empty list is returned.
        If Not SettingsHelper.IsPublicSector Then
            Dim pentry As New EntriesEngine.EntriesRow(Me)
            With pentry
                .SyntAccountCodeDb = CorrSyntAcc
                ' Debit partner rules: a blank CorrSyntAcc still gets the trimmed PartnerCode. A
                ' found account gets it only when Ident is set. An account missing from the cache
                ' gets a blank partner.
                If Not String.IsNullOrWhiteSpace(CorrSyntAcc) Then
                    tmpAcc = BOS.Cache.Accounts.GetAccountByCode(CorrSyntAcc, True)
                    If tmpAcc IsNot Nothing Then
                        If tmpAcc.Ident Then
                            .PartCodeDb = PartnerCode.Trim
                        Else
                            .PartCodeDb = ""
                        End If
                        ' Analytic groups are copied only when ParamAnalyticsCount is nonzero and
                        ' the account enables that analytic.
                        If ParamAnalyticsCount <> 0 Then
                            If tmpAcc.Analytic1 Then
                                .Analytic1CodeDb = AnalyticGroup1
                            End If
                            If tmpAcc.Analytic2 Then
                                .Analytic2CodeDb = AnalyticGroup2
                            End If
                        End If
                    Else
                        .PartCodeDb = ""
                    End If
                Else
                    .PartCodeDb = PartnerCode.Trim
                End If

                .CurrCodeDb = CurrCode
                .SyntAccountCodeCr = SyntAcc
                ' The credit side never carries a partner code.
                .PartCodeCr = ""
                If ParamAnalyticsCount <> 0 AndAlso String.IsNullOrWhiteSpace(SyntAcc) = False Then
                    tmpAcc = BOS.Cache.Accounts.GetAccountByCode(SyntAcc, True)
                    If tmpAcc IsNot Nothing Then
                        If tmpAcc.Analytic1 Then
                            .Analytic1CodeCr = AnalyticGroup1
                        End If
                        If tmpAcc.Analytic2 Then
                            .Analytic2CodeCr = AnalyticGroup2
                        End If
                    End If

                End If
                .CurrCodeCr = CurrCode

                .SummNCC = SummNCC
                .SummCurr = Summ
                .Comment = PaymentAim
                ' Op "M" and IsSystemGenerated mark the row as a generated entry, which ties it to
                ' the SystemGenerated entry states tested in PrepareToExport.
                .Op = "M"
                .IsSystemGenerated = True
            End With
            entriesList.Add(pentry)
        End If
        Return entriesList
    End Function

End Class
