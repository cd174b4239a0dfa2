' Represents a cash document that moves money into the cash desk: its single system entry debits
' the desk's account and credits CorrSyntAcc. FillBody and ParseBody store and restore the body
' fields by key, and ParseBody also repairs currency and amount values in convert and upgrade
' modes. GettingCodesFromIdentifiers and GettingIdentifiersFromCodes keep PartnerCode, PayerName,
' Base and ECRCheckNum in step with the base PartnerID, PartnerName, Comment and SpecField. Store
' checks the correspondent account's currencies, can rebuild the entries with
' GenerateSystemEntries, and then hands off to the base store.
Imports QuataVik.Core.StringExtension
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.EntriesEngine
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports QuataVik.Core
Imports QuataVik.Core.Exchange
Imports QuataVik.Core.GE
Imports QuataVik.Core.ShortExtensions

Public Class CashIn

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

    Public Property PayerName As String = ""

    Public Property CorrSyntAcc As String = ""

    Public Property Base As String = ""

    Public Property Attached As String = ""

    ''' <summary>
    ''' Amount kept beside the base Summ. ParseBody copies Summ into it when the currency is blank
    ''' in convert mode, or when the currency equals BOS.NCC and the value is zero in upgrade mode.
    ''' </summary>
    Public Property SummNCC As Decimal = 0

    Public Property PartnerCode As String = ""
    ''' <summary>
    ''' Held in the first 13 characters of the base SpecField, as set up by the two mapping methods
    ''' below.
    ''' </summary>
    Public Property ECRCheckNum As String = ""
#End Region

#Region "Methods"

    ''' <summary>
    ''' Key names here must match the ones ParseBody reads. PayerName, Base, PartnerCode and
    ''' ECRCheckNum get no key of their own; the mapping methods copy them to and from PartnerName,
    ''' Comment, PartnerID and SpecField.
    ''' </summary>
    Protected Overrides Sub FillBody(ByVal bodyWriter As DocumentBodyWriter)
        Me.CommonFillBody(bodyWriter)
        With bodyWriter
            .WriteString("Cash", CashDesk)
            .WriteString("CorrAcc", CorrSyntAcc)
            .WriteString("Appendix", Attached)
            .WriteDecimal("SummaNCC", SummNCC)
        End With
    End Sub


    Protected Overrides Sub ParseBody(ByVal bodyReader As DocumentBodyReader)
        Me.CommonParseBody(bodyReader)
        With bodyReader
            Me.CashDesk = .GetString("Cash")
            Me.CorrSyntAcc = .GetString("CorrAcc")
            Me.Attached = .GetString("Appendix")
            Me.SummNCC = .GetDecimal("SummaNCC")

            ' Convert mode reads extra keys and forces the cash desk to "001". The payer name and
            ' base overwrite the partner name and comment only when they differ after trimming.
            If BOS.ConvertMode Then
                Me.CashDesk = "001"
                Me.CurrCode = .GetString("Curr")
                Me.PartnerCode = .GetString("Partner")
                Me.PayerName = .GetString("PayerName")
                Me.Base = .GetString("Base")
                If Me.PayerName.Trim <> Me.PartnerName.Trim Then
                    Me.PartnerName = PayerName
                End If
                If Me.Base.Trim <> Me.Comment.Trim Then
                    Me.Comment = Base
                End If
                ' Called here because in convert mode this mapping only resolves PartnerID from
                ' the PartnerCode just read, and skips the name and comment copies.
                Me.GettingIdentifiersFromCodes()
                ' A blank currency counts as NCC, so the NCC amount equals the document amount:
                ' Summ 150 with a blank Curr gives CurrCode = BOS.NCC and SummNCC 150.
                If String.IsNullOrWhiteSpace(Me.CurrCode) Then
                    Me.CurrCode = Me.BOS.NCC
                    Me.SummNCC = Me.Summ
                End If
            ElseIf Me.BOS.UpgradeMode Then
                ' Only bodies written under database version 603 are adjusted; any other version
                ' keeps the values read above.
                Dim DBVersion As Short = CShort(Me.BOS.CoreParams.DBVersion)
                If DBVersion = 603 Then
                    Me.CurrCode = .GetString("Curr")
                    ' In the NCC currency a zero SummNCC is filled from a non-zero Summ: Summ 200
                    ' and SummNCC 0 become SummNCC 200.
                    If Me.CurrCode = BOS.NCC Then
                        If Me.SummNCC = 0 AndAlso Me.Summ <> 0 Then
                            Me.SummNCC = Me.Summ
                        End If
                    Else
                        ' For another currency the code moves the old Summ into SummNCC and takes
                        ' the currency amount from SummaCurr. For example, Summ 500 and SummaCurr
                        ' 20 become SummNCC 500 and Summ 20. A zero SummaCurr leaves both values
                        ' as they were.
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
    ''' Outside convert mode this also refreshes Base, PayerName and ECRCheckNum from the base
    ''' fields. In convert mode ParseBody has already set them.
    ''' </summary>
    Protected Overrides Sub GettingCodesFromIdentifiers()
        Me.PartnerCode = modDocs.GetPartnerCodeFromPartnerID(BOS, PartnerID, Nothing)
        If Not BOS.ConvertMode Then
            Me.Base = Me.Comment
            Me.PayerName = Me.PartnerName
            ' Takes the first 13 characters with trailing spaces dropped, which reverses the
            ' 13-wide LeftAlign in GettingIdentifiersFromCodes.
            Me.ECRCheckNum = Mid(Me.SpecField, 1, 13).TrimEnd
        End If
    End Sub

    Protected Overrides Sub GettingIdentifiersFromCodes()
        PartnerID = modDocs.GetPartnerIDFromPartnerCode(BOS, PartnerCode, Nothing)
        If Not BOS.ConvertMode Then
            Me.Comment = Me.Base
            Me.PartnerName = Me.PayerName
            ' Fills the 13-character slot that GettingCodesFromIdentifiers later reads back with
            ' Mid(…, 1, 13).
            Me.SpecField = Me.ECRCheckNum.LeftAlign(13)
        End If
    End Sub

    ''' <summary>
    ''' Builds a fresh CashIn through the constructor without an ISN, so nothing is loaded. Date and
    ''' body fields are copied, but DocNum is not.
    ''' </summary>
    Friend Overrides Function Clone() As Document
        Dim NewDoc As New CashIn(BOS)
        With NewDoc
            .DocDate = DocDate
            .CashDesk = CashDesk
            .CorrSyntAcc = CorrSyntAcc
            .AnalyticGroup1 = AnalyticGroup1
            .AnalyticGroup2 = AnalyticGroup2
            .CurrCode = CurrCode
            .Summ = Summ
            .SummNCC = SummNCC
            .PartnerCode = PartnerCode
            .PayerName = PayerName
            .Base = Base
            .Attached = Attached
            ' Stored entries are copied only when the setting allows it, the entries were
            ' hand-edited, and at least one exists.
            If BOS.Params.CopyDocumentEntries AndAlso EntryState = EntryStates.ManualEdited AndAlso GetStoredEntriesList.Count > 0 Then
                For Each NewEntryRow As EntriesRow In GetStoredEntriesList
                    ' Each row is cloned with NewDoc passed in, so the copies are tied to the new
                    ' document.
                    .AddNewEntry(NewEntryRow.Clone(NewDoc))
                Next
            End If
        End With
        Return NewDoc
    End Function

    ''' <summary>
    ''' Builds exactly one exchange record. DocHasSystemEntries is true for either system-generated
    ''' state, and hand-made entries travel in ManualEntriesList.
    ''' </summary>
    Public Overrides Function PrepareToExport() As ExchangeBase()
        Dim E As New Exchange.CashIn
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
            .PayerName = Me.PayerName
            .Base = Me.Base
            .ECRCheckNumber = Me.ECRCheckNum
            .Attached = Attached
            .IsDraft = Me.IsDraftOrDeleted
            .IsDeleted = Me.IsDeleted
            .DocHasSystemEntries = Me.EntryState.Inlist(EntryStates.SystemGenerated_Processed, EntryStates.SystemGenerated_Draft)
            .ManualEntriesList = Me.GetManualEntriesList
        End With
        Return {E}
    End Function

    ''' <summary>
    ''' Returns at most one row: debit the desk's account and credit CorrSyntAcc, both in CurrCode.
    ''' Summ is the currency amount and SummNCC the NCC amount. In the public sector the list comes
    ''' back empty.
    ''' </summary>
    Public Overrides Function GenerateSystemEntries() As List(Of EntriesRow)
        Dim CashSyntAcc As String = modDocs.GetCashSyntAccount(BOS, CashDesk)
        Dim EntriesList As New List(Of EntriesRow)

        If Not SettingsHelper.IsPublicSector Then
            Dim NewEntryRow As New EntriesRow(Me)
            With NewEntryRow
                .SyntAccountCodeDb = CashSyntAcc
                .PartCodeDb = ""
                ' Debit analytics are set only when analytics are enabled and the cash account is
                ' found in the cache with the matching analytic flag.
                If ParamAnalyticsCount <> 0 AndAlso Not String.IsNullOrWhiteSpace(CashSyntAcc) Then
                    Dim AccCashSyntAcc As AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(CashSyntAcc, True)
                    If AccCashSyntAcc IsNot Nothing Then
                        If AccCashSyntAcc.Analytic1 Then .Analytic1CodeDb = AnalyticGroup1
                        If AccCashSyntAcc.Analytic2 Then .Analytic2CodeDb = AnalyticGroup2
                    End If
                End If
                .CurrCodeDb = CurrCode
                .SyntAccountCodeCr = CorrSyntAcc
                ' If the correspondent account is filled and known, the credit partner code is
                ' kept only when that account has Ident set. If the account is unknown, the code
                ' is cleared. If no correspondent account is given, the trimmed PartnerCode is
                ' always used.
                If Not String.IsNullOrWhiteSpace(CorrSyntAcc) Then
                    Dim AccCorrSyntAcc As AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(CorrSyntAcc, True)
                    If AccCorrSyntAcc IsNot Nothing Then
                        If AccCorrSyntAcc.Ident Then .PartCodeCr = PartnerCode.Trim Else .PartCodeCr = ""
                        If ParamAnalyticsCount <> 0 Then
                            If AccCorrSyntAcc.Analytic1 Then .Analytic1CodeCr = AnalyticGroup1
                            If AccCorrSyntAcc.Analytic2 Then .Analytic2CodeCr = AnalyticGroup2
                        End If
                    Else
                        .PartCodeCr = ""
                    End If
                Else
                    .PartCodeCr = PartnerCode.Trim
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
    ''' Characters are cleaned and the checks run before any entry regeneration. ProcessStoreMode
    ''' gets the request first, and MyBase.Store runs only when it returns False.
    ''' </summary>
    Public Overrides Sub Store(ByVal sr As StoreRequest)
        Me.RemoveIllegalChars()
        If Not BOS.ConvertMode Then
            ' Outside convert mode the date must fall in the working period, and a filled
            ' CorrSyntAcc must exist and accept CurrCode.
            BOS.CS.CheckWorkingPeriod(Me.DocDate, True, "Date")
            If Not String.IsNullOrWhiteSpace(Me.CorrSyntAcc) Then
                Dim AccCorrSyntAcc As AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(Me.CorrSyntAcc, True)
                If AccCorrSyntAcc IsNot Nothing Then
                    Dim CurrOk As Boolean = False
                    Dim CurrList() As String
                    ' CurrString is a "!"-separated list, and each item is trimmed before it is
                    ' compared with CurrCode. For example, "USD ! EUR" accepts "EUR".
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
                    Throw New ASException(String.Format(Resources.AccNotExist, Me.CorrSyntAcc.Trim), NameOf(CorrSyntAcc))
                End If
            End If
        End If

        ' Entries are rebuilt only when the request asks for it and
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
