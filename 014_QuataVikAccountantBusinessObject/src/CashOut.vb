' Represents a cash document that moves money out of the cash desk: its single system entry debits
' CorrSyntAcc and credits the desk's account. FillBody and ParseBody store and restore the body
' fields, including the passport number and aim, by key. ParseBody also repairs currency and
' amounts in convert mode and for database version 603 in upgrade mode. The two mapping methods
' keep PartnerCode, ReceiverName and Base in step with the base PartnerID, PartnerName and
' Comment. Store validates the correspondent account's currencies, can rebuild entries through
' GenerateSystemEntries, and then defers to the base store.
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.EntriesEngine
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports QuataVik.Core
Imports QuataVik.Core.StringExtension
Imports QuataVik.Core.Exchange
Imports QuataVik.Core.GE
Imports QuataVik.Core.ShortExtensions

Public Class CashOut

    Inherits Document

#Region "Constructors"

    Public Sub New(ByVal BOS As BusinessObjectsServer)
        Me.New(BOS, Guid.Empty)
    End Sub

    ''' <summary>
    ''' A non-empty mISN loads the stored document through Load. Guid.Empty, which the one-argument
    ''' constructor passes, leaves every property at its default.
    ''' </summary>
    Public Sub New(ByVal BOS As BusinessObjectsServer, ByVal mISN As Guid)
        MyBase.New(BOS, True, "")
        If (mISN <> System.Guid.Empty) Then
            Me.Load(mISN)
        End If
    End Sub

#End Region

#Region "Properties"

    Public Property CashDesk As String = ""

    Public Property ReceiverName As String = ""

    Public Property CorrSyntAcc As String = ""

    Public Property Base As String = ""

    Public Property Appendix As String = ""

    Public Property NPassport As String = ""

    Public Property Aim As String = ""

    ''' <summary>
    ''' Amount kept next to the base Summ. ParseBody fills it from Summ when the currency is blank
    ''' in convert mode, or when the currency is BOS.NCC and the value is zero in upgrade mode.
    ''' </summary>
    Public Property SummNCC As Decimal = 0

    Public Property PartnerCode As String = ""
#End Region

#Region "Methods"

    ''' <summary>
    ''' Each key written here is read back under the same name in ParseBody. ReceiverName, Base and
    ''' PartnerCode have no key of their own and travel through PartnerName, Comment and PartnerID.
    ''' </summary>
    Protected Overrides Sub FillBody(ByVal bodyWriter As DocumentBodyWriter)
        Me.CommonFillBody(bodyWriter)
        With bodyWriter
            .WriteString("Cash", CashDesk)
            .WriteString("CorrAcc", CorrSyntAcc)
            .WriteString("Appendix", Appendix)
            .WriteString("NPassport", NPassport)
            .WriteString("Aim", Aim)
            .WriteDecimal("SummaNCC", SummNCC)
        End With
    End Sub

    Protected Overrides Sub ParseBody(ByVal bodyReader As DocumentBodyReader)
        Me.CommonParseBody(bodyReader)
        With bodyReader
            Me.CashDesk = .GetString("Cash")
            Me.CorrSyntAcc = .GetString("CorrAcc")
            Me.Appendix = .GetString("Appendix")
            Me.NPassport = .GetString("NPassport")
            Me.Aim = .GetString("Aim")
            Me.SummNCC = .GetDecimal("SummaNCC")

            ' Convert mode reads the currency, partner, receiver and base keys and forces the cash
            ' desk to "001". ReceiverName and Base replace PartnerName and Comment only when they
            ' differ after trimming.
            If BOS.ConvertMode Then
                Me.CashDesk = "001"
                Me.CurrCode = .GetString("Curr")
                Me.PartnerCode = .GetString("Partner")
                Me.ReceiverName = .GetString("ReceiverName")
                Me.Base = .GetString("Base")
                If Me.ReceiverName.Trim <> Me.PartnerName.Trim Then
                    Me.PartnerName = Me.ReceiverName
                End If
                If Me.Base.Trim <> Me.Comment.Trim Then
                    Me.Comment = Base
                End If
                ' Called explicitly here; in convert mode it only resolves PartnerID from the
                ' PartnerCode read above.
                Me.GettingIdentifiersFromCodes()
                ' A blank currency is treated as NCC, so the NCC amount equals the document
                ' amount: Summ 80 with a blank Curr gives CurrCode = BOS.NCC and SummNCC 80.
                If String.IsNullOrWhiteSpace(Me.CurrCode) Then
                    Me.CurrCode = Me.BOS.NCC
                    Me.SummNCC = Me.Summ
                End If
            ElseIf Me.BOS.UpgradeMode Then
                ' Only bodies stored under database version 603 are changed; any other version
                ' keeps what was read above.
                Dim DBVersion As Short = CShort(BOS.CoreParams.DBVersion)
                If DBVersion = 603 Then
                    Me.CurrCode = .GetString("Curr")
                    ' In the NCC currency a zero SummNCC takes a non-zero Summ: Summ 300 and
                    ' SummNCC 0 become SummNCC 300.
                    If Me.CurrCode = BOS.NCC Then
                        If Me.SummNCC = 0 AndAlso Me.Summ <> 0 Then
                            Me.SummNCC = Me.Summ
                        End If
                    Else
                        ' For another currency the old Summ moves to SummNCC and SummaCurr becomes
                        ' the new Summ. For example, Summ 900 and SummaCurr 45 become SummNCC 900
                        ' and Summ 45. A zero SummaCurr leaves both unchanged.
                        Dim summaCurr As Decimal = .GetDecimal("SummaCurr")
                        If summaCurr <> 0 Then
                            Me.SummNCC = Me.Summ
                            Me.Summ = summaCurr
                        End If
                    End If
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' PartnerCode is always refreshed from PartnerID. Base and ReceiverName are taken from Comment
    ''' and PartnerName only outside convert mode, because ParseBody sets them itself there.
    ''' </summary>
    Protected Overrides Sub GettingCodesFromIdentifiers()
        Me.PartnerCode = modDocs.GetPartnerCodeFromPartnerID(Me.BOS, Me.PartnerID, Nothing)
        If Not BOS.ConvertMode Then
            Me.Base = Me.Comment
            Me.ReceiverName = Me.PartnerName
        End If
    End Sub

    ''' <summary>
    ''' Reverse of GettingCodesFromIdentifiers. In convert mode ParseBody has already written
    ''' Comment and PartnerName, so only PartnerID is resolved.
    ''' </summary>
    Protected Overrides Sub GettingIdentifiersFromCodes()
        Me.PartnerID = modDocs.GetPartnerIDFromPartnerCode(Me.BOS, Me.PartnerCode, Nothing)
        If Not BOS.ConvertMode Then
            Me.Comment = Me.Base
            Me.PartnerName = Me.ReceiverName
        End If
    End Sub

    ''' <summary>
    ''' Creates a fresh CashOut without an ISN, so nothing is loaded. Date and body fields are
    ''' copied, but DocNum is not.
    ''' </summary>
    Friend Overrides Function Clone() As Document
        Dim NewDoc As New CashOut(BOS)
        With NewDoc
            .DocDate = Me.DocDate
            .CashDesk = Me.CashDesk
            .CorrSyntAcc = Me.CorrSyntAcc
            .AnalyticGroup1 = Me.AnalyticGroup1
            .AnalyticGroup2 = Me.AnalyticGroup2
            .CurrCode = Me.CurrCode
            .Summ = Me.Summ
            .SummNCC = Me.SummNCC
            .Aim = Me.Aim
            .PartnerCode = Me.PartnerCode
            .ReceiverName = Me.ReceiverName
            .Base = Me.Base
            .Appendix = Me.Appendix
            .NPassport = Me.NPassport
            ' Stored entries are copied only when the setting allows it, the entries were
            ' hand-edited, and at least one exists.
            If BOS.Params.CopyDocumentEntries AndAlso EntryState = EntryStates.ManualEdited AndAlso GetStoredEntriesList.Count > 0 Then
                For Each NewEntryRow As EntriesRow In GetStoredEntriesList
                    ' Each row is cloned with NewDoc passed in, so the copies belong to the new
                    ' document.
                    .AddNewEntry(NewEntryRow.Clone(NewDoc))
                Next
            End If
        End With
        Return NewDoc
    End Function

    ''' <summary>
    ''' Produces exactly one exchange record. DocHasSystemEntries is true for either
    ''' system-generated state, and hand-made entries go in ManualEntriesList.
    ''' </summary>
    Public Overrides Function PrepareToExport() As ExchangeBase()
        Dim E As New Exchange.CashOut
        With E
            .CashDesk = Me.CashDesk
            .DocumentDate = Me.DocDate
            .DocumentNumber = Me.DocNum
            .CorrSyntAcc = Me.CorrSyntAcc
            .AnalyticGroup1 = Me.AnalyticGroup1
            .AnalyticGroup2 = Me.AnalyticGroup2
            .CurrencyCode = Me.CurrCode
            .Amount = Me.Summ
            .AmountNCC = Me.SummNCC
            .PartnerCode = Me.PartnerCode
            .ReceiverName = Me.ReceiverName
            .Aim = Me.Aim
            .Base = Me.Base
            .Appendix = Me.Appendix
            .PassportNumber = Me.NPassport
            .IsDraft = Me.IsDraftOrDeleted
            .IsDeleted = Me.IsDeleted
            .DocHasSystemEntries = Me.EntryState.Inlist(EntryStates.SystemGenerated_Processed, EntryStates.SystemGenerated_Draft)
            .ManualEntriesList = Me.GetManualEntriesList
        End With
        Return {E}
    End Function

    ''' <summary>
    ''' Returns at most one row, the mirror of the incoming cash entry: debit CorrSyntAcc and credit
    ''' the desk's account, both in CurrCode. Summ is the currency amount and SummNCC the NCC
    ''' amount. In the public sector the list is empty.
    ''' </summary>
    Public Overrides Function GenerateSystemEntries() As List(Of EntriesRow)
        Dim CashSyntAcc As String = modDocs.GetCashSyntAccount(BOS, CashDesk)
        Dim EntriesList As New List(Of EntriesRow)

        If Not SettingsHelper.IsPublicSector Then
            Dim NewEntryRow As New EntriesRow(Me)
            With NewEntryRow
                .SyntAccountCodeDb = Me.CorrSyntAcc
                ' If the correspondent account is filled and known, the debit partner code is kept
                ' only when the account has Ident set. If the account is unknown, the code is
                ' cleared. If no correspondent account is given, the trimmed PartnerCode is always
                ' used.
                If Not String.IsNullOrWhiteSpace(CorrSyntAcc) Then
                    Dim AccCorrSyntAcc As AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(CorrSyntAcc, True)
                    If AccCorrSyntAcc IsNot Nothing Then
                        If AccCorrSyntAcc.Ident Then .PartCodeDb = PartnerCode.Trim Else .PartCodeDb = ""
                        ' Debit analytics follow the correspondent account's own analytic flags
                        ' and apply only when analytics are enabled.
                        If ParamAnalyticsCount <> 0 Then
                            If AccCorrSyntAcc.Analytic1 Then .Analytic1CodeDb = AnalyticGroup1
                            If AccCorrSyntAcc.Analytic2 Then .Analytic2CodeDb = AnalyticGroup2
                        End If
                    Else
                        .PartCodeDb = ""
                    End If
                Else
                    .PartCodeDb = PartnerCode.Trim
                End If
                .CurrCodeDb = CurrCode
                .SyntAccountCodeCr = CashSyntAcc
                .PartCodeCr = ""
                ' Credit analytics need analytics enabled, a filled cash account, and that
                ' account's analytic flags in the cache.
                If ParamAnalyticsCount <> 0 AndAlso Not String.IsNullOrWhiteSpace(CashSyntAcc) Then
                    Dim AccCashSyntAcc As AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(CashSyntAcc, True)
                    If AccCashSyntAcc IsNot Nothing Then
                        If AccCashSyntAcc.Analytic1 Then .Analytic1CodeCr = AnalyticGroup1
                        If AccCashSyntAcc.Analytic2 Then .Analytic2CodeCr = AnalyticGroup2
                    End If
                End If
                .CurrCodeCr = CurrCode
                .SummNCC = SummNCC
                .SummCurr = Me.Summ
                .Comment = Me.Base
                .Op = "M"
                .IsSystemGenerated = True
            End With
            EntriesList.Add(NewEntryRow)
        End If

        Return EntriesList
    End Function

    ''' <summary>
    ''' Characters are cleaned and the checks run before entries are rebuilt. ProcessStoreMode gets
    ''' the request first, and MyBase.Store runs only when it returns False.
    ''' </summary>
    Public Overrides Sub Store(ByVal sr As StoreRequest)
        Me.RemoveIllegalChars()
        If Not BOS.ConvertMode Then
            ' Outside convert mode the date must fall in the working period, and a filled
            ' CorrSyntAcc must exist and list CurrCode among its currencies.
            BOS.CS.CheckWorkingPeriod(Me.DocDate, True, "Date")
            If Not String.IsNullOrWhiteSpace(Me.CorrSyntAcc) Then
                Dim AccCorrSyntAcc As AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(Me.CorrSyntAcc, True)
                If AccCorrSyntAcc IsNot Nothing Then
                    Dim CurrOk As Boolean = False
                    Dim CurrList() As String
                    ' CurrString is split on "!" and each item is trimmed before comparing. For
                    ' example, "EUR ! USD" accepts CurrCode "USD", and a code not in the list
                    ' raises InvalidAccCurr.
                    CurrList = Split(AccCorrSyntAcc.CurrString, "!")
                    For Counter As Integer = 0 To CurrList.Count - 1
                        If CurrList(Counter).Trim = Me.CurrCode Then
                            CurrOk = True
                            Exit For
                        End If
                    Next
                    If Not CurrOk Then
                        Throw New ASException(String.Format(Resources.InvalidAccCurr, Me.CorrSyntAcc, Me.CashDesk, Me.CurrCode), NameOf(CorrSyntAcc))
                    End If
                Else
                    Throw New ASException(String.Format(Resources.AccNotExist, Me.CorrSyntAcc.Trim), "CorrSyntAcc")
                End If
            End If
        End If

        ' Entries are regenerated only when the request asks for it and
        ' ValidateOnRegenerateSystemEntries agrees. SetNewEntryList is called after generating the
        ' rows and before adding them.
        If sr.RegenerateEntries AndAlso ValidateOnRegenerateSystemEntries(sr) Then
            Dim NewSystemEntriesList As List(Of EntriesRow) = GenerateSystemEntries()
            SetNewEntryList()
            For Each TmpEntryRow As EntriesRow In NewSystemEntriesList
                AddNewEntry(TmpEntryRow)
            Next
        End If

        If Not Me.ProcessStoreMode(sr) Then MyBase.Store(sr)
    End Sub

#End Region

End Class
