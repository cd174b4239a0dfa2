' Builds, checks, loads and saves the debit/credit postings of one base document, and keeps the
' stored account remainders in step with them. Callers add postings with AddEntry, whose inner
' routine checks the sums and currencies and resolves each side through
' AddRowElementForVerifyRemains; that routine validates the account, partner and analytics and
' records each distinct remainder key in a shared list. Store then works inside one BOS
' transaction: it backs out and deletes any booked postings, writes the new ones as booked pairs
' or as draft rows, adjusts remainders through UpdateRemByEntry and UpdateAccRest, and runs
' VerifyRemains over every key gathered on the way. The constructors call Load, which fills the
' booked or draft lists from the database. The nested EntriesRow is the editable grid row with
' per-property validators, VerifyRow is one remainder key with its account attributes, and
' PatternRow holds string templates.
Imports System.Data.SqlClient
Imports QuataVik.Core
Imports DevExpress.XtraEditors.DXErrorProvider
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core.Resources

''' <summary>
''' One instance serves one base document. Its lists, dates and document number are per-document
''' state shared by Load, AddEntryInner, Store and VerifyRemains. The expected order is construction
''' (which may load stored postings), then AddEntry for each new posting, then Store.
''' </summary>
Public Class EntriesEngine
    ''' <summary>
    ''' Server context used for everything outside this class: the connection, transaction calls,
    ''' parameters such as IgnoreEntrSumZero and CheckEntriesCorr, the caches, the national currency
    ''' code NCC and the convert/upgrade mode flags. AddEntry does nothing at all while it is
    ''' Nothing.
    ''' </summary>
    Protected BOS As BusinessObjectsServer

    ''' <summary>
    ''' Postings accepted by AddEntryInner during this session, in the order they were added. A
    ''' posting dropped for a zero sum under IgnoreEntrSumZero never reaches this list. Store
    ''' numbers these rows from 1 and writes them either as booked pairs or as draft rows.
    ''' </summary>
    Private CreatedEntriesList As List(Of EntriesRow)
    ''' <summary>
    ''' Booked postings read by Load, with rows flagged fDBCR. When it is non-empty, Store first
    ''' reverses each posting's remainder effect and deletes all booked rows of the document. In
    ''' delete-only mode Store then rewrites these rows as drafts. DraftedEntriesList, filled by the
    ''' draft branch of Load, is the alternative that GetStoredEntriesList prefers whenever it holds
    ''' rows.
    ''' </summary>
    Private StoredEntriesList As List(Of EntriesRow)
    ' Проводки из черновика
    Private DraftedEntriesList As List(Of EntriesRow)
    ''' <summary>
    ''' Distinct remainder keys (account, partner code, analytics, currency) touched by added
    ''' postings and by reversed stored postings. AddRowElementForVerifyRemains adds to it and
    ''' returns an existing entry when the key repeats. VerifyRemains walks it at the end of Store.
    ''' </summary>
    Private ListOfVerifyingRemains As List(Of VerifyRow)
    ''' <summary>
    ''' Collects debit/credit account pairs in AddEntryInner when CheckEntriesCorr is on. Store
    ''' validates all the pairs at once, and only when booking rather than drafting.
    ''' </summary>
    Private mSyntAccountsCorrsChecker As SyntAccountsCorrsChecker

    ''' <summary>
    ''' Set by Load from whether its query returned any rows. Store sets it to False before writing
    ''' and back to True once the created rows are written. The draft branch of Load reads it to
    ''' skip draft rows when booked rows were found.
    ''' </summary>
    Private mStoredInDb As Boolean
    Private mBaseDocGuid As Guid = Nothing

    Private mBaseDocument As Document
    Private mDate As Date
    Private mDocNum As String = String.Empty
    Private mDocType As DocumentType
    Private mUserID As Int16
    ' Только для чтения. Дата транзакции
    Private mTransDate As Date
    ' Признак, что документ является черновиком
    Private mDocIsDraft As Boolean

    Protected Friend Sub New(BOS As BusinessObjectsServer, BaseDocument As Document, Optional IsLoadEntriesWithoutDocumentState As Boolean = False)
        Me.BOS = BOS
        ' The first constructor copies the header values from the document. The draft flag comes
        ' from IsDraftOrDeleted, so a deleted document also takes the draft path in Load.
        mBaseDocument = BaseDocument
        mStoredInDb = False
        mDate = mBaseDocument.DocDate
        mDocIsDraft = mBaseDocument.IsDraftOrDeleted
        mDocNum = mBaseDocument.DocNum
        mDocType = mBaseDocument.DocType
        mBaseDocGuid = mBaseDocument.ISN
        ' mTransDate starts equal to the document date. Load overwrites both when booked rows
        ' exist, and afterwards only Load changes mTransDate.
        mTransDate = mDate
        ' The lists and the checker must exist before Load adds rows to them.
        Initialize()
        ' AndAlso binds tighter than OrElse, so this reads StoredInDb OrElse
        ' (IsFixedAssetsDocument AndAlso ConvertMode). A fixed-assets document that is not yet
        ' stored still loads, but only in convert mode.
        If mBaseDocument.StoredInDb OrElse mBaseDocument.IsFixedAssetsDocument AndAlso BOS.ConvertMode Then
            ' Nothing is loaded for documents that do not allow entries, so the lists stay empty
            ' and Store treats the document as having no prior postings.
            If mBaseDocument.AllowCreateAnyEntries Then Load(mBaseDocGuid, IsLoadEntriesWithoutDocumentState)
        End If
    End Sub

    ''' <summary>
    ''' The second constructor opens an existing document by key. Unlike the first, it does not copy
    ''' the date, number, type or draft flag from the document. mDocIsDraft stays False and mDocType
    ''' keeps its default, while mDate, mTransDate, mDocNum and mUserID come only from booked rows
    ''' found by Load.
    ''' </summary>
    Friend Sub New(BOS As BusinessObjectsServer, BaseDocumentIsn As Guid)
        Me.BOS = BOS
        mBaseDocGuid = BaseDocumentIsn
        mBaseDocument = BOS.CS.LoadDocument(mBaseDocGuid, False)
        ' This value is provisional. Load is called with the force flag, so its booked branch
        ' always runs and resets this to HasRows. Draft rows are then read only if no booked rows
        ' came back.
        mStoredInDb = True
        Initialize()
        Load(mBaseDocGuid, True)
    End Sub

    ''' <summary>
    ''' Creates empty lists and a new correspondence checker. Both constructors call it before Load,
    ''' and nothing else recreates these objects, so the state lasts for the engine's whole
    ''' lifetime.
    ''' </summary>
    Private Sub Initialize()
        CreatedEntriesList = New List(Of EntriesRow)
        StoredEntriesList = New List(Of EntriesRow)
        DraftedEntriesList = New List(Of EntriesRow)
        ListOfVerifyingRemains = New List(Of VerifyRow)
        mSyntAccountsCorrsChecker = New SyntAccountsCorrsChecker(BOS, False)
    End Sub

    ''' <summary>
    ''' Unpacks the caller's row into AddEntryInner, which builds a fresh EntriesRow bound to the
    ''' base document. The object passed in is never stored. Its partner IDs, Trans, names and
    ''' template fields are ignored, and IDs and account attributes are recomputed.
    ''' </summary>
    Protected Friend Sub AddEntry(EntryRow As EntriesRow)
        If IsNothing(BOS) Then Exit Sub

        With EntryRow
            AddEntryInner(.SyntAccountCodeDb, .PartCodeDb, .Analytic1CodeDb, .Analytic2CodeDb, .CurrCodeDb, .SyntAccountCodeCr,
                          .PartCodeCr, .Analytic1CodeCr, .Analytic2CodeCr, .CurrCodeCr, .SummNCC, .SummCurr, .Comment, .Op,
                          .IsSystemGenerated)
        End With
    End Sub

    ''' <summary>
    ''' Checks and stores one posting. Nothing arguments keep the row's defaults, sums are rounded,
    ''' and a blank Op becomes "M". The sum and currency rules then run, and each side is resolved
    ''' against the chart of accounts. Outside convert and upgrade modes, balance-type consistency
    ''' is enforced and the account pair is queued for the correspondence check. Any failure throws
    ''' ASException, and a zero-sum posting under IgnoreEntrSumZero is silently dropped.
    ''' </summary>
    Private Sub AddEntryInner(SyntAccountCodeDb As String, PartCodeDb As String, Analytic1CodeDb As String,
                              Analytic2CodeDb As String, CurrCodeDb As String, SyntAccountCodeCr As String,
                              PartCodeCr As String, Analytic1CodeCr As String, Analytic2CodeCr As String,
                              CurrCodeCr As String, SummNCC As Decimal, SummCurr As Decimal, Comment As String,
                              Optional Op As String = "", Optional IsSystemGenerated As Boolean = False)
        ' The row is tied to mBaseDocument, so the grid validators reach BOS through that
        ' document.
        Dim EntryRow As New EntriesRow(mBaseDocument)
        With EntryRow
            ' A Nothing argument leaves the row's String.Empty default in place, so later
            ' comparisons and parameters never see Nothing from this path.
            If SyntAccountCodeDb IsNot Nothing Then .SyntAccountCodeDb = SyntAccountCodeDb
            If SyntAccountCodeCr IsNot Nothing Then .SyntAccountCodeCr = SyntAccountCodeCr
            If CurrCodeDb IsNot Nothing Then .CurrCodeDb = CurrCodeDb
            If CurrCodeCr IsNot Nothing Then .CurrCodeCr = CurrCodeCr
            If PartCodeDb IsNot Nothing Then .PartCodeDb = PartCodeDb
            If PartCodeCr IsNot Nothing Then .PartCodeCr = PartCodeCr
            If Analytic1CodeDb IsNot Nothing Then .Analytic1CodeDb = Analytic1CodeDb
            If Analytic2CodeDb IsNot Nothing Then .Analytic2CodeDb = Analytic2CodeDb
            If Analytic1CodeCr IsNot Nothing Then .Analytic1CodeCr = Analytic1CodeCr
            If Analytic2CodeCr IsNot Nothing Then .Analytic2CodeCr = Analytic2CodeCr
            ' Both sums pass through RoundAs(2) before the zero tests, so the tests below apply to
            ' the adjusted values rather than the raw arguments.
            .SummNCC = SummNCC.RoundAs(2)
            .SummCurr = SummCurr.RoundAs(2)
            If Comment IsNot Nothing Then .Comment = Comment
            ' A blank, whitespace or Nothing Op is stored as "M". Only "R", "C", "O" and "I" get
            ' special treatment in the sum rules below.
            .Op = If(String.IsNullOrWhiteSpace(Op), "M", Op)
            .IsSystemGenerated = IsSystemGenerated

            ' A zero NCC sum is an error unless IgnoreEntrSumZero is set. With the flag set, Exit
            ' Sub drops the posting before any account check, so it is neither validated nor
            ' added. For example, SummNCC 0 and SummCurr 5 with the flag on leaves the lists
            ' unchanged.
            If .SummNCC = 0 Then
                If Not BOS.Params.IgnoreEntrSumZero Then _
                    Throw New ASException(Resources.EntriesSumIsZero, "EntriesEngine")
                ' This return skips the remainder registration and the list add, so an ignored
                ' posting leaves no trace.
                Exit Sub
            ' A zero currency sum with a non-zero NCC sum is allowed only for ops R, C, O and I,
            ' and even then at least one side must be in a currency other than NCC. For example,
            ' Op "C" with both sides in NCC throws ForRvlBothCurrIsNCC. Any other op throws
            ' CurSumIsZero, or is dropped when IgnoreEntrSumZero is set.
            ElseIf .SummCurr = 0 Then
                If .Op.Inlist("R", "C", "O", "I") Then
                    If .CurrCodeDb = BOS.NCC AndAlso .CurrCodeCr = BOS.NCC Then _
                        Throw New ASException(Resources.ForRvlBothCurrIsNCC, "EntriesEngine")
                Else
                    ' For ordinary ops this mirrors the NCC rule above: an error by default, a
                    ' silent drop under IgnoreEntrSumZero.
                    If Not BOS.Params.IgnoreEntrSumZero Then _
                        Throw New ASException(Resources.CurSumIsZero, "EntriesEngine")
                    Exit Sub
                End If
            ElseIf .Op = "R" Then
                Throw New ASException(Resources.ForRvlCurSumisntZero, "EntriesEngine")
            End If
            ' A posting may involve at most one currency other than NCC. Two different non-NCC
            ' codes throw BothCurrAreNotNCC, while a foreign currency paired with NCC, or the same
            ' foreign code on both sides, passes.
            If .CurrCodeDb <> BOS.NCC AndAlso .CurrCodeCr <> BOS.NCC AndAlso .CurrCodeDb <> .CurrCodeCr Then _
                Throw New ASException(String.Format(Resources.BothCurrAreNotNCC, .CurrCodeDb, .CurrCodeCr), "EntriesEngine")

            ' Validates the debit side (account exists and is a leaf, currency allowed, partner
            ' and analytics present exactly when the account requires them) and registers its
            ' remainder key. The partner ID, off-balance flag and account path are copied back
            ' from the resolved key.
            Dim row As VerifyRow = AddRowElementForVerifyRemains(.SyntAccountCodeDb, .PartCodeDb,
                                      .Analytic1CodeDb, .Analytic2CodeDb,
                                      .CurrCodeDb, True, False)
            .PartDbID = row.PartID
            .SyntAccountOffBalanceDb = row.SyntAccountOffBalance
            .SyntAccountPathDb = row.SyntAccountPath

            ' The same resolution for the credit side. IsDebit False only selects the credit-side
            ' wording of the error messages.
            row = AddRowElementForVerifyRemains(.SyntAccountCodeCr, .PartCodeCr, .Analytic1CodeCr,
                                                .Analytic2CodeCr, .CurrCodeCr, False, False)
            .PartCrID = row.PartID
            .SyntAccountOffBalanceCr = row.SyntAccountOffBalance
            .SyntAccountPathCr = row.SyntAccountPath
            ' Convert and upgrade modes skip both the balance-type rule and the correspondence
            ' queue.
            If Not BOS.ConvertMode AndAlso Not BOS.UpgradeMode Then
                ' Xor is True when exactly one side is off-balance. Mixing an off-balance account
                ' with a balance account is rejected, while two off-balance sides or two balance
                ' sides pass.
                If .SyntAccountOffBalanceDb Xor .SyntAccountOffBalanceCr Then
                    Throw New ASException(Resources.SyntAccountsTypeBalanceInconsistency, "EntriesEngine")
                End If
                ' Pairs are only collected here. Store calls Validate once over all of them, and
                ' only when it is not making a draft.
                If BOS.Params.CheckEntriesCorr Then _
                    mSyntAccountsCorrsChecker.Add(.SyntAccountCodeDb, .SyntAccountCodeCr, .SyntAccountPathDb, .SyntAccountPathCr, "", Nothing)
            End If
        End With

        ' Only postings that passed every check above reach the list Store writes.
        CreatedEntriesList.Add(EntryRow)
    End Sub

    ''' <summary>
    ''' Saves the postings inside one BOS transaction, opened after the working-period check. The
    ''' order is: back out and delete booked postings, or delete old drafts; number and resolve the
    ''' created rows; check correspondences; write booked pairs or drafts; enforce the empty-list
    ''' rule; verify remainders; rewrite old booked rows as drafts in delete-only mode; commit.
    ''' Remainders of the old postings are backed out before the new ones are applied, so
    ''' VerifyRemains sees the net result.
    ''' </summary>
    Protected Friend Sub Store(MakeDraft As Boolean, Optional IsDeleteDocument As Boolean = False, Optional IsFullDelete As Boolean = False)
        ' Worked cases: IsDeleteDocument True with IsFullDelete False gives True (delete postings
        ' only); IsFullDelete True gives False; IsDeleteDocument False always gives False.
        Dim IsDeleteOnlyEntries = IsDeleteDocument AndAlso Not IsFullDelete
        ' The posting date must lie in a working period, except in convert and upgrade modes. The
        ' check runs before BeginTrans.
        If Not BOS.ConvertMode AndAlso Not BOS.UpgradeMode Then BOS.CS.CheckWorkingPeriod(mDate, True, Nothing)
        BOS.BeginTrans()
        ' VB converts the count to Boolean here, so any non-zero count counts as True.
        If StoredEntriesList.Count Then
            For Each storedEntryRow In StoredEntriesList
                ' IsForDelete True applies each old posting with the reverse sign and registers
                ' its keys, so accounts these postings leave are still checked by VerifyRemains.
                UpdateRemByEntry(storedEntryRow, True)
            Next
            Using Command As New SqlCommand
                Command.Connection = BOS.Connection
                Command.CommandType = CommandType.StoredProcedure
                ' Removes every booked row of the base document in one call, after their remainder
                ' effects were reversed above.
                Command.CommandText = "asp_deleteEntries"
                With Command.Parameters
                    .Add("@BaseISN", SqlDbType.UniqueIdentifier).Value = mBaseDocGuid
                End With
                Command.ExecuteNonQuery()
            End Using
        Else
            ' Old drafts are removed only when no booked postings exist and this is not a
            ' delete-only call. In delete-only mode existing drafts are left in place.
            If DraftedEntriesList.Count AndAlso Not IsDeleteOnlyEntries Then
                Using Command As New SqlCommand
                    Command.Connection = BOS.Connection
                    Command.CommandType = CommandType.StoredProcedure
                    Command.CommandText = "asp_deleteDraftEntries"
                    With Command.Parameters
                        .Add("@BaseISN", SqlDbType.UniqueIdentifier).Value = mBaseDocGuid
                    End With
                    Command.ExecuteNonQuery()
                End Using
            End If
        End If
        ' Set to True again only after the created rows are actually written. With an empty
        ' created list it stays False.
        mStoredInDb = False
        If CreatedEntriesList.Count Then
            ' Trans numbers run 1, 2, 3 and so on in list order. Stored booked rows are not
            ' renumbered, because only the created list is walked.
            Dim Trans As Int16 = 1

            For Each row As EntriesRow In CreatedEntriesList
                ' Brings each partner ID in line with its code. A code with ID -1 is looked up
                ' now, and a blank code with a leftover ID is reset to -1. For example, blank code
                ' and ID 42 becomes ID -1.
                If Not String.IsNullOrWhiteSpace(row.PartCodeDb) AndAlso row.PartDbID = -1 Then
                    row.PartDbID = GetPartnerIDFromCode(BOS, row.PartCodeDb, Nothing, True)
                ElseIf String.IsNullOrWhiteSpace(row.PartCodeDb) AndAlso row.PartDbID <> -1 Then
                    row.PartDbID = -1
                End If
                If Not String.IsNullOrWhiteSpace(row.PartCodeCr) AndAlso row.PartCrID = -1 Then
                    row.PartCrID = GetPartnerIDFromCode(BOS, row.PartCodeCr, Nothing, True)
                ElseIf String.IsNullOrWhiteSpace(row.PartCodeCr) AndAlso row.PartCrID <> -1 Then
                    row.PartCrID = -1
                End If
                row.Trans = Trans
                Trans += 1
            Next

            ' AccCode and AccCorCode are passed to Validate and then used in the InvalidAccCorr
            ' message, which names the offending pair. Drafts skip this check.
            If Not MakeDraft AndAlso BOS.Params.CheckEntriesCorr Then
                Dim AccCode As String = String.Empty, AccCorCode As String = String.Empty
                If Not mSyntAccountsCorrsChecker.Validate(AccCode, AccCorCode) Then _
                    Throw New ASException(String.Format(Resources.InvalidAccCorr, AccCode, AccCorCode), "EntriesEngine")
            End If

            ' Booked form: each posting becomes two rows through asp_StoreEntry, a debit half and
            ' a credit half, followed by the remainder update.
            If Not MakeDraft Then
                Using Command As New SqlCommand
                    With Command
                        .Connection = BOS.Connection
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "asp_StoreEntry"
                        ' The number is read from the document again at store time, so a number
                        ' changed after construction is the one saved.
                        mDocNum = mBaseDocument.DocNum

                        ' Header parameters are set once. Per-row parameters are declared without
                        ' values and reassigned for each half.
                        .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = mDate
                        .Parameters.Add("@BaseISN", SqlDbType.UniqueIdentifier).Value = mBaseDocGuid
                        .Parameters.Add("@DocNum", SqlDbType.NVarChar, 13).Value = mDocNum

                        .Parameters.Add("@UserID", SqlDbType.SmallInt).Value = mUserID

                        .Parameters.Add("@Comment", SqlDbType.NVarChar, 255)
                        .Parameters.Add("@SystemGenerate", SqlDbType.Bit)
                        .Parameters.Add("@Op", SqlDbType.Char, 1)
                        .Parameters.Add("@Trans", SqlDbType.SmallInt)
                        .Parameters.Add("@Acc", SqlDbType.NVarChar, 12)
                        .Parameters.Add("@AccCor", SqlDbType.NVarChar, 12)
                        .Parameters.Add("@PartID", SqlDbType.Int)
                        .Parameters.Add("@PartIDCor", SqlDbType.Int)
                        .Parameters.Add("@Analytic1", SqlDbType.NVarChar, 12)
                        .Parameters.Add("@Analytic1Cor", SqlDbType.NVarChar, 12)
                        .Parameters.Add("@Analytic2", SqlDbType.NVarChar, 12)
                        .Parameters.Add("@Analytic2Cor", SqlDbType.NVarChar, 12)
                        .Parameters.Add("@CurrCode", SqlDbType.NChar, 3)
                        .Parameters.Add("@CurrCodeCor", SqlDbType.NChar, 3)
                        .Parameters.Add("@Summ", SqlDbType.Money)
                        .Parameters.Add("@CurSumm", SqlDbType.Money)
                        .Parameters.Add("@DbCr", SqlDbType.Bit)

                        ' Debit half: Acc is the debit account and AccCor the credit account, with
                        ' DbCr True. CurSumm is the NCC sum when the debit currency is NCC,
                        ' otherwise SummCurr. Example: debit in NCC, credit in a foreign currency,
                        ' SummNCC 1000, SummCurr 10 gives a debit half with CurSumm 1000 and a
                        ' credit half with CurSumm 10.
                        For Each row As EntriesRow In CreatedEntriesList
                            .Parameters("@Comment").Value = row.Comment
                            .Parameters("@SystemGenerate").Value = row.IsSystemGenerated
                            .Parameters("@Op").Value = row.Op
                            .Parameters("@Trans").Value = row.Trans
                            .Parameters("@Acc").Value = row.SyntAccountCodeDb
                            .Parameters("@AccCor").Value = row.SyntAccountCodeCr
                            .Parameters("@PartID").Value = row.PartDbID
                            .Parameters("@PartIDCor").Value = row.PartCrID
                            .Parameters("@Analytic1").Value = row.Analytic1CodeDb
                            .Parameters("@Analytic1Cor").Value = row.Analytic1CodeCr
                            .Parameters("@Analytic2").Value = row.Analytic2CodeDb
                            .Parameters("@Analytic2Cor").Value = row.Analytic2CodeCr
                            .Parameters("@CurrCode").Value = row.CurrCodeDb
                            .Parameters("@CurrCodeCor").Value = row.CurrCodeCr
                            .Parameters("@Summ").Value = row.SummNCC
                            .Parameters("@CurSumm").Value = If(row.CurrCodeDb = BOS.NCC, row.SummNCC, row.SummCurr)
                            .Parameters("@DbCr").Value = True
                            .ExecuteNonQuery()

                            ' Credit half: every side-specific parameter is swapped, DbCr is
                            ' False, and CurSumm follows the credit currency by the same rule.
                            ' @Summ is the NCC sum on both halves.
                            .Parameters("@Acc").Value = row.SyntAccountCodeCr
                            .Parameters("@AccCor").Value = row.SyntAccountCodeDb
                            .Parameters("@PartID").Value = row.PartCrID
                            .Parameters("@PartIDCor").Value = row.PartDbID
                            .Parameters("@Analytic1").Value = row.Analytic1CodeCr
                            .Parameters("@Analytic1Cor").Value = row.Analytic1CodeDb
                            .Parameters("@Analytic2").Value = row.Analytic2CodeCr
                            .Parameters("@Analytic2Cor").Value = row.Analytic2CodeDb
                            .Parameters("@CurrCode").Value = row.CurrCodeCr
                            .Parameters("@CurrCodeCor").Value = row.CurrCodeDb
                            .Parameters("@Summ").Value = row.SummNCC
                            .Parameters("@CurSumm").Value = If(row.CurrCodeCr = BOS.NCC, row.SummNCC, row.SummCurr)
                            .Parameters("@DbCr").Value = False
                            .ExecuteNonQuery()
                            ' Applied after both halves are written. IsForDelete False also stores
                            ' the resolved partner IDs back on the row.
                            UpdateRemByEntry(row, False)
                        Next
                    End With
                End Using
            Else
                ' Draft form: one row per posting through asp_StoreDraftEntry, holding both sides.
                ' No remainder changes are made for drafts.
                Using Command As New SqlCommand
                    With Command
                        .Connection = BOS.Connection
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "asp_StoreDraftEntry"
                        .Parameters.Add("@BaseISN", SqlDbType.UniqueIdentifier).Value = mBaseDocGuid
                        .Parameters.Add("@AccDb", SqlDbType.NVarChar, 12)
                        .Parameters.Add("@AccCr", SqlDbType.NVarChar, 12)
                        .Parameters.Add("@PartDbID", SqlDbType.Int)
                        .Parameters.Add("@PartCrID", SqlDbType.Int)
                        .Parameters.Add("@Analytic1Db", SqlDbType.NVarChar, 12)
                        .Parameters.Add("@Analytic1Cr", SqlDbType.NVarChar, 12)
                        .Parameters.Add("@Analytic2Db", SqlDbType.NVarChar, 12)
                        .Parameters.Add("@Analytic2Cr", SqlDbType.NVarChar, 12)
                        .Parameters.Add("@CurrCodeDb", SqlDbType.NChar, 3)
                        .Parameters.Add("@CurrCodeCr", SqlDbType.NChar, 3)
                        .Parameters.Add("@Summ", SqlDbType.Money)
                        .Parameters.Add("@CurSumm", SqlDbType.Money)
                        .Parameters.Add("@Comment", SqlDbType.NVarChar, 255)
                        .Parameters.Add("@Op", SqlDbType.Char, 1)
                        .Parameters.Add("@Trans", SqlDbType.SmallInt)
                        For Each row As EntriesRow In CreatedEntriesList
                            .Parameters("@AccDb").Value = row.SyntAccountCodeDb
                            .Parameters("@AccCr").Value = row.SyntAccountCodeCr
                            .Parameters("@PartDbID").Value = row.PartDbID
                            .Parameters("@PartCrID").Value = row.PartCrID
                            .Parameters("@Analytic1Db").Value = row.Analytic1CodeDb
                            .Parameters("@Analytic1Cr").Value = row.Analytic1CodeCr
                            .Parameters("@Analytic2Db").Value = row.Analytic2CodeDb
                            .Parameters("@Analytic2Cr").Value = row.Analytic2CodeCr
                            .Parameters("@CurrCodeDb").Value = row.CurrCodeDb
                            .Parameters("@CurrCodeCr").Value = row.CurrCodeCr
                            .Parameters("@Summ").Value = row.SummNCC
                            ' Unlike the booked halves, a draft keeps SummCurr unless both sides
                            ' are NCC. Debit NCC with credit foreign, SummNCC 1000 and SummCurr
                            ' 10, stores CurSumm 10.
                            .Parameters("@CurSumm").Value = If(row.CurrCodeDb = BOS.NCC AndAlso row.CurrCodeCr = BOS.NCC, row.SummNCC, row.SummCurr)
                            .Parameters("@Comment").Value = row.Comment
                            .Parameters("@Op").Value = row.Op
                            .Parameters("@Trans").Value = row.Trans
                            .ExecuteNonQuery()
                        Next
                    End With
                End Using
            End If
            mStoredInDb = True
        ElseIf Not BOS.ConvertMode AndAlso Not MakeDraft AndAlso Not IsDeleteDocument AndAlso BOS.CS.IsDocumentCannotStoreWithEmptyEntriesList(mDocType) Then
            Throw New ASException(Resources.ValidateEntrListIsEmpty, "EntriesEngine")
        End If

        ' Remainders are verified outside convert and upgrade modes, when booking or when old
        ' booked postings were just reversed. A draft store with no prior booked postings changes
        ' no remainders and skips the check.
        If Not BOS.ConvertMode AndAlso Not BOS.UpgradeMode Then If Not MakeDraft OrElse StoredEntriesList.Count Then VerifyRemains()

        ' In delete-only mode the booked postings just deleted are written back as draft rows with
        ' their loaded Trans values. This does not happen when the document's entry state is
        ' SystemGenerated_Processed.
        If IsDeleteOnlyEntries AndAlso
           StoredEntriesList.Count AndAlso mBaseDocument.EntryState <> EntryStates.SystemGenerated_Processed Then
            Using Command As New SqlCommand
                With Command
                    .Connection = BOS.Connection
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_StoreDraftEntry"
                    .Parameters.Add("@BaseISN", SqlDbType.UniqueIdentifier).Value = mBaseDocGuid
                    .Parameters.Add("@AccDb", SqlDbType.NVarChar, 12)
                    .Parameters.Add("@AccCr", SqlDbType.NVarChar, 12)
                    .Parameters.Add("@PartDbID", SqlDbType.Int)
                    .Parameters.Add("@PartCrID", SqlDbType.Int)
                    .Parameters.Add("@Analytic1Db", SqlDbType.NVarChar, 12)
                    .Parameters.Add("@Analytic1Cr", SqlDbType.NVarChar, 12)
                    .Parameters.Add("@Analytic2Db", SqlDbType.NVarChar, 12)
                    .Parameters.Add("@Analytic2Cr", SqlDbType.NVarChar, 12)
                    .Parameters.Add("@CurrCodeDb", SqlDbType.NChar, 3)
                    .Parameters.Add("@CurrCodeCr", SqlDbType.NChar, 3)
                    .Parameters.Add("@Summ", SqlDbType.Money)
                    .Parameters.Add("@CurSumm", SqlDbType.Money)
                    .Parameters.Add("@Comment", SqlDbType.NVarChar, 255)
                    .Parameters.Add("@Op", SqlDbType.Char, 1)
                    .Parameters.Add("@Trans", SqlDbType.SmallInt)
                    For Each row As EntriesRow In StoredEntriesList
                        .Parameters("@AccDb").Value = row.SyntAccountCodeDb
                        .Parameters("@AccCr").Value = row.SyntAccountCodeCr
                        .Parameters("@PartDbID").Value = row.PartDbID
                        .Parameters("@PartCrID").Value = row.PartCrID
                        .Parameters("@Analytic1Db").Value = row.Analytic1CodeDb
                        .Parameters("@Analytic1Cr").Value = row.Analytic1CodeCr
                        .Parameters("@Analytic2Db").Value = row.Analytic2CodeDb
                        .Parameters("@Analytic2Cr").Value = row.Analytic2CodeCr
                        .Parameters("@CurrCodeDb").Value = row.CurrCodeDb
                        .Parameters("@CurrCodeCr").Value = row.CurrCodeCr
                        .Parameters("@Summ").Value = row.SummNCC
                        ' Same CurSumm rule as the draft write above: SummNCC only when both sides
                        ' are NCC.
                        .Parameters("@CurSumm").Value = If(row.CurrCodeDb = BOS.NCC AndAlso row.CurrCodeCr = BOS.NCC, row.SummNCC, row.SummCurr)
                        .Parameters("@Comment").Value = row.Comment
                        .Parameters("@Op").Value = row.Op
                        .Parameters("@Trans").Value = row.Trans
                        .ExecuteNonQuery()
                    Next
                End With
            End Using
        End If
        ' Reached only when no step above threw.
        BOS.CommitTrans()
    End Sub

    ''' <summary>
    ''' Changing this moves the date used by Store and by VerifyRemains. TransDate keeps the loaded
    ''' date, and VerifyRemains starts from the earlier of the two.
    ''' </summary>
    Protected Friend Property [Date] As Date
        Get
            Return mDate
        End Get
        Set(value As Date)
            mDate = value
        End Set
    End Property

    ''' <summary>
    ''' Date of the booked postings as loaded. It equals the document date when nothing booked was
    ''' read.
    ''' </summary>
    Protected Friend ReadOnly Property TransDate As Date
        Get
            Return mTransDate
        End Get
    End Property

    ''' <summary>
    ''' Returns the live list, not a copy, so callers see and affect the engine's own rows. Drafts
    ''' take precedence whenever any were loaded.
    ''' </summary>
    Protected Friend ReadOnly Property GetStoredEntriesList As List(Of EntriesRow)
        Get
            Return If(DraftedEntriesList.Count = 0, StoredEntriesList, DraftedEntriesList)
        End Get
    End Property

    ''' <summary>
    ''' The booked query runs unless the document is a draft. The draft query runs only for drafts,
    ''' and only when the booked query found nothing. The force flag enables both queries, so booked
    ''' rows still win over drafts when both exist.
    ''' </summary>
    Private Sub Load(mBaseDocISN As Guid, IsLoadEntriesWithoutDocumentState As Boolean)
        Using Command As New SqlCommand
            With Command
                .Connection = BOS.Connection
                ' Uses the report timeout rather than the default command timeout.
                .CommandTimeout = BOS.ReportQueryTimeout
                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@BaseISN", SqlDbType.UniqueIdentifier).Value = mBaseDocISN
                ' Booked postings are read for non-draft documents, or for any document when
                ' forced.
                If Not mDocIsDraft OrElse IsLoadEntriesWithoutDocumentState Then
                    .CommandText = "asp_LoadEntries"
                    Using Reader = .ExecuteReader
                        With Reader
                            ' Ordinals are resolved once before the loop instead of by name for
                            ' every row.
                            Dim IsBookedOrdinal = .GetOrdinal("fDBCR")
                            Dim DateOrdinal = .GetOrdinal("fDATE")
                            Dim DocNumOrdinal = .GetOrdinal("fDOCNUM")
                            Dim UserIDOrdinal = .GetOrdinal("fUSERID")
                            Dim TransOrdinal = .GetOrdinal("fTRANS")
                            Dim OpOrdinal = .GetOrdinal("fOP")
                            Dim CommentOrdinal = .GetOrdinal("fCOMMENT")
                            Dim IsSystemGeneratedOrdinal = .GetOrdinal("fSYSTEMGENERATE")
                            Dim SyntAccountCodeDbOrdinal = .GetOrdinal("fACC")
                            Dim SyntAccountCodeCrOrdinal = .GetOrdinal("fACCCOR")
                            Dim PartDbIDOrdinal = .GetOrdinal("fPARTID")
                            Dim PartCrIDOrdinal = .GetOrdinal("fPARTIDCOR")
                            Dim PartDbCodeOrdinal = .GetOrdinal("fPARTCODE")
                            Dim PartCrCodeOrdinal = .GetOrdinal("fPARTCORCODE")
                            Dim PartDbCaptionOrdinal = .GetOrdinal("fPARTCAPTION")
                            Dim PartCrCaptionOrdinal = .GetOrdinal("fPARTCORCAPTION")
                            Dim Analytic1DbCodeOrdinal = .GetOrdinal("fANALYTIC1")
                            Dim Analytic1CrCodeOrdinal = .GetOrdinal("fANALYTIC1COR")
                            Dim Analytic2DbCodeOrdinal = .GetOrdinal("fANALYTIC2")
                            Dim Analytic2CrCodeOrdinal = .GetOrdinal("fANALYTIC2COR")
                            Dim Analytic1DbCaptionOrdinal = .GetOrdinal("fANALYTIC1CAPTION")
                            Dim Analytic1CrCaptionOrdinal = .GetOrdinal("fANALYTIC1CORCAPTION")
                            Dim Analytic2DbCaptionOrdinal = .GetOrdinal("fANALYTIC2CAPTION")
                            Dim Analytic2CrCaptionOrdinal = .GetOrdinal("fANALYTIC2CORCAPTION")
                            Dim CurrCodeDbOrdinal = .GetOrdinal("fCUR")
                            Dim CurrCodeCrOrdinal = .GetOrdinal("fCURCOR")
                            Dim SummOrdinal = .GetOrdinal("fSUMM")
                            Dim CurSummOrdinal = .GetOrdinal("fCURSUMM")
                            ' Any returned row, debit or credit half, marks the document as
                            ' stored. This also suppresses the draft query below.
                            mStoredInDb = .HasRows
                            Do While .Read
                                ' Only debit halves (fDBCR True) create rows, so each booked pair
                                ' yields one EntriesRow. Credit halves are skipped unless consumed
                                ' by the extra Read below.
                                If .GetBoolean(IsBookedOrdinal) Then
                                    ' Header values are overwritten by every debit half, so the
                                    ' last one read decides the date, number and user.
                                    mDate = .GetDateTime(DateOrdinal)
                                    mTransDate = mDate
                                    mDocNum = .GetString(DocNumOrdinal)
                                    mUserID = .GetInt16(UserIDOrdinal)

                                    Dim row As New EntriesRow(mBaseDocument)

                                    row.Trans = .GetInt16(TransOrdinal)
                                    row.Op = .GetString(OpOrdinal)
                                    row.Comment = .GetString(CommentOrdinal)
                                    row.IsSystemGenerated = .GetBoolean(IsSystemGeneratedOrdinal)
                                    row.SyntAccountCodeDb = .GetString(SyntAccountCodeDbOrdinal)
                                    row.SyntAccountCodeCr = .GetString(SyntAccountCodeCrOrdinal)
                                    row.PartDbID = .GetInt32(PartDbIDOrdinal)
                                    row.PartCrID = .GetInt32(PartCrIDOrdinal)
                                    row.PartCodeDb = .GetString(PartDbCodeOrdinal)
                                    row.PartCodeCr = .GetString(PartCrCodeOrdinal)
                                    row.PartNameDb = .GetString(PartDbCaptionOrdinal)
                                    row.PartNameCr = .GetString(PartCrCaptionOrdinal)
                                    row.Analytic1CodeDb = .GetString(Analytic1DbCodeOrdinal)
                                    row.Analytic1CodeCr = .GetString(Analytic1CrCodeOrdinal)
                                    row.Analytic2CodeDb = .GetString(Analytic2DbCodeOrdinal)
                                    row.Analytic2CodeCr = .GetString(Analytic2CrCodeOrdinal)
                                    row.Analytic1NameDb = .GetString(Analytic1DbCaptionOrdinal)
                                    row.Analytic1NameCr = .GetString(Analytic1CrCaptionOrdinal)
                                    row.Analytic2NameDb = .GetString(Analytic2DbCaptionOrdinal)
                                    row.Analytic2NameCr = .GetString(Analytic2CrCaptionOrdinal)
                                    row.CurrCodeDb = .GetString(CurrCodeDbOrdinal)
                                    row.CurrCodeCr = .GetString(CurrCodeCrOrdinal)
                                    row.SummNCC = .GetDecimal(SummOrdinal)
                                    ' Store writes CurSumm equal to SummNCC on the debit half when
                                    ' the debit currency is NCC. In that case this advances to the
                                    ' next row and takes its CurSumm, which Store wrote as the
                                    ' credit-side currency sum. If no row follows, SummCurr stays
                                    ' 0.
                                    If row.CurrCodeDb = BOS.NCC Then
                                        If .Read Then row.SummCurr = .GetDecimal(CurSummOrdinal)
                                    Else
                                        ' A debit side in a foreign currency already carries
                                        ' SummCurr on its own half.
                                        row.SummCurr = .GetDecimal(CurSummOrdinal)
                                    End If
                                    StoredEntriesList.Add(row)
                                End If
                            Loop
                        End With
                    End Using
                End If

                ' Drafts are read for draft documents, or when forced.
                If mDocIsDraft OrElse IsLoadEntriesWithoutDocumentState Then
                    ' Booked rows found above suppress the draft rows.
                    If Not mStoredInDb Then
                        .CommandText = "asp_LoadDraftEntries"
                        Using Reader = .ExecuteReader
                            With Reader
                                Dim TransOrdinal = .GetOrdinal("fTRANS")
                                Dim OpOrdinal = .GetOrdinal("fOP")
                                Dim CommentOrdinal = .GetOrdinal("fCOMMENT")
                                Dim SyntAccountCodeDbOrdinal = .GetOrdinal("fACCDB")
                                Dim SyntAccountCodeCrOrdinal = .GetOrdinal("fACCCR")
                                Dim PartDbIDOrdinal = .GetOrdinal("fPARTDBID")
                                Dim PartCrIDOrdinal = .GetOrdinal("fPARTCRID")
                                Dim PartDbCodeOrdinal = .GetOrdinal("fPARTDBCODE")
                                Dim PartCrCodeOrdinal = .GetOrdinal("fPARTCRCODE")
                                Dim PartDbCaptionOrdinal = .GetOrdinal("fPARTDBCAPTION")
                                Dim PartCrCaptionOrdinal = .GetOrdinal("fPARTCRCAPTION")
                                Dim Analytic1DbCodeOrdinal = .GetOrdinal("fANALYTIC1DB")
                                Dim Analytic1CrCodeOrdinal = .GetOrdinal("fANALYTIC1CR")
                                Dim Analytic2DbCodeOrdinal = .GetOrdinal("fANALYTIC2DB")
                                Dim Analytic2CrCodeOrdinal = .GetOrdinal("fANALYTIC2CR")
                                Dim Analytic1DbCaptionOrdinal = .GetOrdinal("fANALYTIC1DBCAPTION")
                                Dim Analytic1CrCaptionOrdinal = .GetOrdinal("fANALYTIC1CRCAPTION")
                                Dim Analytic2DbCaptionOrdinal = .GetOrdinal("fANALYTIC2DBCAPTION")
                                Dim Analytic2CrCaptionOrdinal = .GetOrdinal("fANALYTIC2CRCAPTION")
                                Dim CurrCodeDbOrdinal = .GetOrdinal("fCURRCODEDB")
                                Dim CurrCodeCrOrdinal = .GetOrdinal("fCURRCODECR")
                                Dim SummNCCOrdinal = .GetOrdinal("fSUMM")
                                Dim SummCurrOrdinal = .GetOrdinal("fCURSUMM")
                                ' mStoredInDb becomes True when draft rows exist as well.
                                mStoredInDb = .HasRows
                                Do While .Read
                                    Dim row As New EntriesRow(mBaseDocument)
                                    row.Trans = .GetInt16(TransOrdinal)
                                    row.Op = .GetString(OpOrdinal)
                                    row.Comment = .GetString(CommentOrdinal)
                                    row.SyntAccountCodeDb = .GetString(SyntAccountCodeDbOrdinal)
                                    row.SyntAccountCodeCr = .GetString(SyntAccountCodeCrOrdinal)
                                    row.PartDbID = .GetInt32(PartDbIDOrdinal)
                                    row.PartCrID = .GetInt32(PartCrIDOrdinal)
                                    row.PartCodeDb = .GetString(PartDbCodeOrdinal)
                                    row.PartCodeCr = .GetString(PartCrCodeOrdinal)
                                    row.PartNameDb = .GetString(PartDbCaptionOrdinal)
                                    row.PartNameCr = .GetString(PartCrCaptionOrdinal)
                                    row.Analytic1CodeDb = .GetString(Analytic1DbCodeOrdinal)
                                    row.Analytic1CodeCr = .GetString(Analytic1CrCodeOrdinal)
                                    row.Analytic2CodeDb = .GetString(Analytic2DbCodeOrdinal)
                                    row.Analytic2CodeCr = .GetString(Analytic2CrCodeOrdinal)
                                    row.Analytic1NameDb = .GetString(Analytic1DbCaptionOrdinal)
                                    row.Analytic1NameCr = .GetString(Analytic1CrCaptionOrdinal)
                                    row.Analytic2NameDb = .GetString(Analytic2DbCaptionOrdinal)
                                    row.Analytic2NameCr = .GetString(Analytic2CrCaptionOrdinal)
                                    row.CurrCodeDb = .GetString(CurrCodeDbOrdinal)
                                    row.CurrCodeCr = .GetString(CurrCodeCrOrdinal)
                                    row.SummNCC = .GetDecimal(SummNCCOrdinal)
                                    ' Draft rows hold both sums directly, with no pairing to
                                    ' resolve.
                                    row.SummCurr = .GetDecimal(SummCurrOrdinal)

                                    DraftedEntriesList.Add(row)
                                Loop
                            End With
                        End Using
                    End If
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Applies one posting to the remainders of both its sides, or reverses it when IsForDelete is
    ''' True. When adding, the partner IDs resolved during key registration are written back to the
    ''' row. When deleting, the row's stored IDs are passed in and kept.
    ''' </summary>
    Private Sub UpdateRemByEntry(EntryRow As EntriesRow, IsForDelete As Boolean)
        With EntryRow
            Dim row As VerifyRow = UpdateAccRest(.SyntAccountCodeDb, .PartCodeDb, .Analytic1CodeDb,
                                                 .Analytic2CodeDb, .CurrCodeDb, .SummNCC, .SummCurr,
                                                 True, IsForDelete, .PartDbID)
            If Not IsForDelete Then .PartDbID = row.PartID
            .SyntAccountOffBalanceDb = row.SyntAccountOffBalance

            row = UpdateAccRest(.SyntAccountCodeCr, .PartCodeCr, .Analytic1CodeCr, .Analytic2CodeCr, .CurrCodeCr,
                                .SummNCC, .SummCurr, False, IsForDelete, .PartCrID)
            If Not IsForDelete Then .PartCrID = row.PartID
            .SyntAccountOffBalanceCr = row.SyntAccountOffBalance
        End With
    End Sub

    ''' <summary>
    ''' Adds one side's amount to its remainder record. It registers the key, makes sure a remainder
    ''' record exists (creating a zero one when adding), and then calls asp_updateRem with a signed
    ''' amount. The shared VerifyRow is returned so callers can read the partner ID and account
    ''' attributes.
    ''' </summary>
    Private Function UpdateAccRest(SyntAccountCode As String, PartCode As String, Analytic1Code As String,
                                   Analytic2Code As String, CurrCode As String, SummNCC As Decimal,
                                   SummCurr As Decimal, IsDebit As Boolean, IsForDelete As Boolean,
                                   PartID As Integer) As VerifyRow
        Dim row As VerifyRow = AddRowElementForVerifyRemains(SyntAccountCode, PartCode, Analytic1Code,
                                                             Analytic2Code, CurrCode, IsDebit, IsForDelete)
        Dim InitRemNC As Decimal = 0
        Dim InitRemCur As Decimal = 0
        Dim RetByInp As Boolean
        With row
            ' When deleting, key registration does not look up the partner, so the stored ID is
            ' placed on the shared key before querying remainders.
            If IsForDelete Then .PartID = PartID
            ' GetInitRem fills InitRemNC, InitRemCur and RetByInp for this key. Zeros are passed
            ' for the two current-remainder arguments.
            BOS.CS.GetInitRem(.SyntAccountCode, .PartID, .Analytic1Code, .Analytic2Code, .CurrCode, InitRemNC,
                              InitRemCur, CDec(0), CDec(0),
                              RetByInp)
            ' RetByInp False means GetInitRem found no remainder record. Deleting then throws a
            ' message that names the partner when there is one, while adding creates the record
            ' below.
            If Not RetByInp Then
                If IsForDelete Then
                    Dim msg As String
                    If String.IsNullOrWhiteSpace(.PartCode) Then
                        msg = String.Format(Resources.WithAccCurrNotExistAccRest, .SyntAccountCode.Trim,
                                            .CurrCode.Trim)
                    Else
                        msg = String.Format(Resources.WithAccPartCurrNotExistAccRest, .PartCode.Trim,
                                            .SyntAccountCode.Trim, .CurrCode.Trim)
                    End If
                    Throw New ASException(msg, "EntriesEngine")
                Else
                    ' Creates a remainder record with all four amounts at zero before the update
                    ' applies the posting.
                    Using Command As New SqlCommand
                        With Command
                            .Connection = BOS.Connection
                            .CommandType = CommandType.StoredProcedure
                            .CommandText = "asp_addAccRestRow"
                            With .Parameters
                                .Add("@Acc", SqlDbType.NVarChar, 12).Value = row.SyntAccountCode
                                .Add("@PartID", SqlDbType.Int).Value = row.PartID
                                .Add("@Analytic1", SqlDbType.NVarChar, 12).Value = row.Analytic1Code
                                .Add("@Analytic2", SqlDbType.NVarChar, 12).Value = row.Analytic2Code
                                .Add("@CurrCode", SqlDbType.NChar, 3).Value = row.CurrCode
                                .Add("@InitRemNC", SqlDbType.Money).Value = 0
                                .Add("@InitRemCur", SqlDbType.Money).Value = 0
                                .Add("@RemNC", SqlDbType.Money).Value = 0
                                .Add("@RemCur", SqlDbType.Money).Value = 0
                                .Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output
                            End With
                            .ExecuteNonQuery()
                            Dim Status = CInt(.Parameters("@Status").Value)
                            ' Status 2 from asp_addAccRestRow is turned into an error whose
                            ' wording depends on whether a partner is set (PartID not -1).
                            If Status = 2 Then
                                If row.PartID <> -1 Then
                                    Throw New ASException(String.Format(Resources.WithAccPartCurrRemExist, row.PartCode, row.SyntAccountCode, row.CurrCode), "EntriesEngine")
                                Else
                                    Throw New ASException(String.Format(Resources.RemExistWithAccAndCur, row.SyntAccountCode, row.CurrCode), "EntriesEngine")
                                End If
                            End If
                        End With
                    End Using
                End If
            End If

            ' Sign of the change: adding a debit gives -1, adding a credit gives +1, deleting a
            ' debit gives +1, deleting a credit gives -1. Deleting a posting therefore exactly
            ' undoes adding it. A debit of 100 is sent as -100, and its removal as +100.
            Dim Multiplyer As Int16 = If(IsDebit AndAlso IsForDelete OrElse
                                         Not IsDebit AndAlso Not IsForDelete, 1, -1)
            Using Command As New SqlCommand
                With Command
                    .Connection = BOS.Connection
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_updateRem"
                    With .Parameters
                        .Add("@Acc", SqlDbType.NVarChar, 12).Value = row.SyntAccountCode
                        .Add("@PartID", SqlDbType.Int).Value = row.PartID
                        .Add("@Analytic1", SqlDbType.NVarChar, 12).Value = row.Analytic1Code
                        .Add("@Analytic2", SqlDbType.NVarChar, 12).Value = row.Analytic2Code
                        .Add("@CurrCode", SqlDbType.NChar, 3).Value = row.CurrCode
                        .Add("@RemNC", SqlDbType.Money).Value = Multiplyer * SummNCC
                        ' The currency remainder moves by the NCC sum when this side's currency is
                        ' NCC, otherwise by SummCurr, with the same sign as the NCC remainder.
                        .Add("@RemCur", SqlDbType.Money).Value =
                            Multiplyer * If(CurrCode = BOS.NCC, SummNCC, SummCurr)
                        .Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                    End With
                    .ExecuteNonQuery()
                    ' A zero @RowCount means no remainder record was updated, and
                    ' RowChangedWhenDeleted is thrown.
                    If CInt(.Parameters("@RowCount").Value) = 0 Then _
                   Throw New ASException(QuataVik.Core.Resources.RowChangedWhenDeleted, "EntriesEngine")
                End With
            End Using
        End With
        ' The row is the shared entry in ListOfVerifyingRemains, not a copy made for this call.
        Return row
    End Function

    ''' <summary>
    ''' Enforces sign rules on every collected remainder key when RemByDayOnRed is on; otherwise it
    ''' does nothing. Type "1" accounts must not go below zero and type "2" accounts must not go
    ''' above zero, in either the NCC or the currency remainder. Type "3" accounts are skipped. The
    ''' first violation throws a message chosen by which of partner, analytic 1 and analytic 2 the
    ''' key carries.
    ''' </summary>
    Private Sub VerifyRemains()
        Dim InitRemNC As Decimal = 0
        Dim InitRemCur As Decimal = 0
        Dim RemNC As Decimal = 0
        Dim RemCur As Decimal = 0
        Dim RetByInp As Boolean
        ' The whole check depends on this parameter.
        If BOS.Params.RemByDayOnRed Then
            For Each rowVerifyRemains As VerifyRow In ListOfVerifyingRemains
                ' Type "3" keys are never checked.
                If rowVerifyRemains.SyntAccountType = "3" Then
                    Continue For
                End If
                With rowVerifyRemains
                    ' GetInitRem is handed RemNC, RemCur and RetByInp for this key, and the checks
                    ' that follow read them as the current remainder.
                    BOS.CS.GetInitRem(.SyntAccountCode, .PartID, .Analytic1Code, .Analytic2Code, .CurrCode, InitRemNC,
                                      InitRemCur, RemNC, RemCur,
                                      RetByInp)
                    ' The sign test on the current remainder runs only when GetInitRem reports a
                    ' record. The dated walk below runs in both cases.
                    If RetByInp Then
                        ' Type "1" fails on any negative remainder. For example, RemNC -0.01 with
                        ' RemCur 0 throws.
                        If .SyntAccountType = "1" Then
                            If RemNC < 0 OrElse RemCur < 0 Then
                                ' Eight message variants cover every combination of partner
                                ' present (PartID not -1) and each analytic blank or set. The date
                                ' shown comes from GetLastEntriesDate, using the overload with
                                ' PartID when a partner is present.
                                If .PartID = -1 AndAlso String.IsNullOrWhiteSpace(.Analytic1Code) AndAlso String.IsNullOrWhiteSpace(.Analytic2Code) Then
                                    Throw New ASException(String.Format(Resources.ExistPasiveRemByDate, .SyntAccountCode, BOS.CS.GetLastEntriesDate(.SyntAccountCode, .CurrCode, Guid.Empty, "").FormatDDMMYY), "EntriesEngine")
                                ElseIf .PartID = -1 AndAlso String.IsNullOrWhiteSpace(.Analytic1Code) Then
                                    Throw New ASException(String.Format(Resources.ExistPasiveRemByDateAndAnalytic2, .SyntAccountCode, BOS.CS.GetLastEntriesDate(.SyntAccountCode, .CurrCode, Guid.Empty, "").FormatDDMMYY, .Analytic2Code), "EntriesEngine")
                                ElseIf .PartID = -1 AndAlso String.IsNullOrWhiteSpace(.Analytic2Code) Then
                                    Throw New ASException(String.Format(Resources.ExistPasiveRemByDateAndAnalytic1, .SyntAccountCode, BOS.CS.GetLastEntriesDate(.SyntAccountCode, .CurrCode, Guid.Empty, "").FormatDDMMYY, .Analytic1Code), "EntriesEngine")
                                ElseIf .PartID = -1 Then
                                    Throw New ASException(String.Format(Resources.ExistPasiveRemByDateAndAnalytics, .SyntAccountCode, BOS.CS.GetLastEntriesDate(.SyntAccountCode, .CurrCode, Guid.Empty, "").FormatDDMMYY, .Analytic1Code, .Analytic2Code), "EntriesEngine")
                                ElseIf String.IsNullOrWhiteSpace(.Analytic1Code) AndAlso String.IsNullOrWhiteSpace(.Analytic2Code) Then
                                    Throw New ASException(String.Format(Resources.ExistPasiveRemByDateAndPart, .PartCode, .SyntAccountCode, BOS.CS.GetLastEntriesDate(.SyntAccountCode, .PartID, .CurrCode, Guid.Empty, "").FormatDDMMYY), "EntriesEngine")
                                ElseIf String.IsNullOrWhiteSpace(.Analytic1Code) Then
                                    Throw New ASException(String.Format(Resources.ExistPasiveRemByDateAndPartAndAnalytic2, .SyntAccountCode, BOS.CS.GetLastEntriesDate(.SyntAccountCode, .PartID, .CurrCode, Guid.Empty, "").FormatDDMMYY, .PartCode, .Analytic2Code), "EntriesEngine")
                                ElseIf String.IsNullOrWhiteSpace(.Analytic2Code) Then
                                    Throw New ASException(String.Format(Resources.ExistPasiveRemByDateAndPartAndAnalytic1, .SyntAccountCode, BOS.CS.GetLastEntriesDate(.SyntAccountCode, .PartID, .CurrCode, Guid.Empty, "").FormatDDMMYY, .PartCode, .Analytic1Code), "EntriesEngine")
                                Else
                                    Throw New ASException(String.Format(Resources.ExistPasiveRemByDateAndPartAndAnalytics, .SyntAccountCode, BOS.CS.GetLastEntriesDate(.SyntAccountCode, .PartID, .CurrCode, Guid.Empty, "").FormatDDMMYY, .PartCode, .Analytic1Code, .Analytic2Code), "EntriesEngine")
                                End If
                            End If
                        End If
                        ' Type "2" mirrors type "1": any positive NCC or currency remainder
                        ' throws, with the same eight message variants.
                        If .SyntAccountType = "2" Then
                            If RemNC > 0 OrElse RemCur > 0 Then
                                If .PartID = -1 AndAlso String.IsNullOrWhiteSpace(.Analytic1Code) AndAlso String.IsNullOrWhiteSpace(.Analytic2Code) Then
                                    Throw New ASException(String.Format(Resources.ExistActiveRemByDate, .SyntAccountCode, BOS.CS.GetLastEntriesDate(.SyntAccountCode, .CurrCode, Guid.Empty, "").FormatDDMMYY), "EntriesEngine")
                                ElseIf .PartID = -1 AndAlso String.IsNullOrWhiteSpace(.Analytic1Code) Then
                                    Throw New ASException(String.Format(Resources.ExistActiveRemByDateAndAnalytic2, .SyntAccountCode, BOS.CS.GetLastEntriesDate(.SyntAccountCode, .CurrCode, Guid.Empty, "").FormatDDMMYY, .Analytic2Code), "EntriesEngine")
                                ElseIf .PartID = -1 AndAlso String.IsNullOrWhiteSpace(.Analytic2Code) Then
                                    Throw New ASException(String.Format(Resources.ExistActiveRemByDateAndAnalytic1, .SyntAccountCode, BOS.CS.GetLastEntriesDate(.SyntAccountCode, .CurrCode, Guid.Empty, "").FormatDDMMYY, .Analytic1Code), "EntriesEngine")
                                ElseIf .PartID = -1 Then
                                    Throw New ASException(String.Format(Resources.ExistActiveRemByDateAndAnalytics, .SyntAccountCode, BOS.CS.GetLastEntriesDate(.SyntAccountCode, .CurrCode, Guid.Empty, "").FormatDDMMYY, .Analytic1Code, .Analytic2Code), "EntriesEngine")
                                ElseIf String.IsNullOrWhiteSpace(.Analytic1Code) AndAlso String.IsNullOrWhiteSpace(.Analytic2Code) Then
                                    Throw New ASException(String.Format(Resources.ExistActiveRemByDateAndPart, .PartCode, .SyntAccountCode, BOS.CS.GetLastEntriesDate(.SyntAccountCode, .PartID, .CurrCode, Guid.Empty, "").FormatDDMMYY), "EntriesEngine")
                                ElseIf String.IsNullOrWhiteSpace(.Analytic1Code) Then
                                    Throw New ASException(String.Format(Resources.ExistActiveRemByDateAndPartAndAnalytic2, .SyntAccountCode, BOS.CS.GetLastEntriesDate(.SyntAccountCode, .PartID, .CurrCode, Guid.Empty, "").FormatDDMMYY, .PartCode, .Analytic2Code), "EntriesEngine")
                                ElseIf String.IsNullOrWhiteSpace(.Analytic2Code) Then
                                    Throw New ASException(String.Format(Resources.ExistActiveRemByDateAndPartAndAnalytic1, .SyntAccountCode, BOS.CS.GetLastEntriesDate(.SyntAccountCode, .PartID, .CurrCode, Guid.Empty, "").FormatDDMMYY, .PartCode, .Analytic1Code), "EntriesEngine")
                                Else
                                    Throw New ASException(String.Format(Resources.ExistActiveRemByDateAndPartAndAnalytics, .SyntAccountCode, BOS.CS.GetLastEntriesDate(.SyntAccountCode, .PartID, .CurrCode, Guid.Empty, "").FormatDDMMYY, .PartCode, .Analytic1Code, .Analytic2Code), "EntriesEngine")
                                End If
                            End If
                        End If
                    End If
                    ' Walks the dated movements returned by asp_VerifyRemains for this key and
                    ' re-checks the sign after each one. The error then names the date of the
                    ' movement where the rule breaks.
                    Using Command As New SqlCommand
                        With Command
                            .Connection = BOS.Connection
                            .CommandType = CommandType.StoredProcedure
                            .CommandText = "asp_VerifyRemains"
                            ' Uses the earlier of the current and loaded dates, so moving a
                            ' document to another date checks from whichever came first.
                            .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = If(mDate <= mTransDate, mDate, mTransDate)
                            .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = rowVerifyRemains.SyntAccountCode
                            .Parameters.Add("@PartID", SqlDbType.Int).Value = rowVerifyRemains.PartID
                            .Parameters.Add("@Analytic1", SqlDbType.NVarChar, 12).Value = rowVerifyRemains.Analytic1Code
                            .Parameters.Add("@Analytic2", SqlDbType.NVarChar, 12).Value = rowVerifyRemains.Analytic2Code
                            .Parameters.Add("@CurrCode", SqlDbType.NChar, 3).Value = rowVerifyRemains.CurrCode
                            Using Reader = .ExecuteReader
                                With Reader
                                    Dim SummOrdinal = .GetOrdinal("SUMM")
                                    Dim CurSummOrdinal = .GetOrdinal("CURSUMM")
                                    While .Read
                                        ' Each returned SUMM and CURSUMM is subtracted from the
                                        ' running remainder. For example, RemNC 50 minus a row of
                                        ' 80 gives -30, which for type "1" throws with that row's
                                        ' fDATE.
                                        RemNC -= .GetDecimal(SummOrdinal)
                                        RemCur -= .GetDecimal(CurSummOrdinal)

                                        ' Alias for the current key, used only to pick the
                                        ' message.
                                        Dim rowEntries = rowVerifyRemains
                                        If rowVerifyRemains.SyntAccountType = "1" Then
                                            If RemNC < 0 OrElse RemCur < 0 Then
                                                If rowEntries.PartID = -1 AndAlso String.IsNullOrWhiteSpace(rowEntries.Analytic1Code) AndAlso String.IsNullOrWhiteSpace(rowEntries.Analytic2Code) Then
                                                    Throw New ASException(String.Format(Resources.ExistPasiveRemByDate, rowEntries.SyntAccountCode, Reader.GetDateTime(Reader.GetOrdinal("fDATE")).FormatDDMMYY), "EntriesEngine")
                                                ElseIf rowEntries.PartID = -1 AndAlso String.IsNullOrWhiteSpace(rowEntries.Analytic1Code) Then
                                                    Throw New ASException(String.Format(Resources.ExistPasiveRemByDateAndAnalytic2, rowEntries.SyntAccountCode, Reader.GetDateTime(Reader.GetOrdinal("fDATE")).FormatDDMMYY, rowEntries.Analytic2Code), "EntriesEngine")
                                                ElseIf rowEntries.PartID = -1 AndAlso String.IsNullOrWhiteSpace(rowEntries.Analytic2Code) Then
                                                    Throw New ASException(String.Format(Resources.ExistPasiveRemByDateAndAnalytic1, rowEntries.SyntAccountCode, Reader.GetDateTime(Reader.GetOrdinal("fDATE")).FormatDDMMYY, rowEntries.Analytic1Code), "EntriesEngine")
                                                ElseIf rowEntries.PartID = -1 Then
                                                    Throw New ASException(String.Format(Resources.ExistPasiveRemByDateAndAnalytics, rowEntries.SyntAccountCode, Reader.GetDateTime(Reader.GetOrdinal("fDATE")).FormatDDMMYY, rowEntries.Analytic1Code, rowEntries.Analytic2Code), "EntriesEngine")
                                                ElseIf String.IsNullOrWhiteSpace(rowEntries.Analytic1Code) AndAlso String.IsNullOrWhiteSpace(rowEntries.Analytic2Code) Then
                                                    Throw New ASException(String.Format(Resources.ExistPasiveRemByDateAndPart, rowEntries.PartCode, rowEntries.SyntAccountCode, Reader.GetDateTime(Reader.GetOrdinal("fDATE")).FormatDDMMYY), "EntriesEngine")
                                                ElseIf String.IsNullOrWhiteSpace(rowEntries.Analytic1Code) Then
                                                    Throw New ASException(String.Format(Resources.ExistPasiveRemByDateAndPartAndAnalytic2, rowEntries.SyntAccountCode, Reader.GetDateTime(Reader.GetOrdinal("fDATE")).FormatDDMMYY, rowEntries.PartCode, rowEntries.Analytic2Code), "EntriesEngine")
                                                ElseIf String.IsNullOrWhiteSpace(rowEntries.Analytic2Code) Then
                                                    Throw New ASException(String.Format(Resources.ExistPasiveRemByDateAndPartAndAnalytic1, rowEntries.SyntAccountCode, Reader.GetDateTime(Reader.GetOrdinal("fDATE")).FormatDDMMYY, rowEntries.PartCode, rowEntries.Analytic1Code), "EntriesEngine")
                                                Else
                                                    Throw New ASException(String.Format(Resources.ExistPasiveRemByDateAndPartAndAnalytics, rowEntries.SyntAccountCode, Reader.GetDateTime(Reader.GetOrdinal("fDATE")).FormatDDMMYY, rowEntries.PartCode, rowEntries.Analytic1Code, rowEntries.Analytic2Code), "EntriesEngine")
                                                End If
                                            End If
                                        End If
                                        ' The same positive-remainder rule as above, applied after
                                        ' each movement.
                                        If rowEntries.SyntAccountType = "2" Then
                                            If RemNC > 0 OrElse RemCur > 0 Then
                                                If rowEntries.PartID = -1 AndAlso String.IsNullOrWhiteSpace(rowEntries.Analytic1Code) AndAlso String.IsNullOrWhiteSpace(rowEntries.Analytic2Code) Then
                                                    Throw New ASException(String.Format(Resources.ExistActiveRemByDate, rowEntries.SyntAccountCode, Reader.GetDateTime(Reader.GetOrdinal("fDATE")).FormatDDMMYY), "EntriesEngine")
                                                ElseIf rowEntries.PartID = -1 AndAlso String.IsNullOrWhiteSpace(rowEntries.Analytic1Code) Then
                                                    Throw New ASException(String.Format(Resources.ExistActiveRemByDateAndAnalytic2, rowEntries.SyntAccountCode, Reader.GetDateTime(Reader.GetOrdinal("fDATE")).FormatDDMMYY, rowEntries.Analytic2Code), "EntriesEngine")
                                                ElseIf rowEntries.PartID = -1 AndAlso String.IsNullOrWhiteSpace(rowEntries.Analytic2Code) Then
                                                    Throw New ASException(String.Format(Resources.ExistActiveRemByDateAndAnalytic1, rowEntries.SyntAccountCode, Reader.GetDateTime(Reader.GetOrdinal("fDATE")).FormatDDMMYY, rowEntries.Analytic1Code), "EntriesEngine")
                                                ElseIf rowEntries.PartID = -1 Then
                                                    Throw New ASException(String.Format(Resources.ExistActiveRemByDateAndAnalytics, rowEntries.SyntAccountCode, Reader.GetDateTime(Reader.GetOrdinal("fDATE")).FormatDDMMYY, rowEntries.Analytic1Code, rowEntries.Analytic2Code), "EntriesEngine")
                                                ElseIf String.IsNullOrWhiteSpace(rowEntries.Analytic1Code) AndAlso String.IsNullOrWhiteSpace(rowEntries.Analytic2Code) Then
                                                    Throw New ASException(String.Format(Resources.ExistActiveRemByDateAndPart, rowEntries.PartCode, rowEntries.SyntAccountCode, Reader.GetDateTime(Reader.GetOrdinal("fDATE")).FormatDDMMYY), "EntriesEngine")
                                                ElseIf String.IsNullOrWhiteSpace(rowEntries.Analytic1Code) Then
                                                    Throw New ASException(String.Format(Resources.ExistActiveRemByDateAndPartAndAnalytic2, rowEntries.SyntAccountCode, Reader.GetDateTime(Reader.GetOrdinal("fDATE")).FormatDDMMYY, rowEntries.PartCode, rowEntries.Analytic2Code), "EntriesEngine")
                                                ElseIf String.IsNullOrWhiteSpace(rowEntries.Analytic2Code) Then
                                                    Throw New ASException(String.Format(Resources.ExistActiveRemByDateAndPartAndAnalytic1, rowEntries.SyntAccountCode, Reader.GetDateTime(Reader.GetOrdinal("fDATE")).FormatDDMMYY, rowEntries.PartCode, rowEntries.Analytic1Code), "EntriesEngine")
                                                Else
                                                    Throw New ASException(String.Format(Resources.ExistActiveRemByDateAndPartAndAnalytics, rowEntries.SyntAccountCode, Reader.GetDateTime(Reader.GetOrdinal("fDATE")).FormatDDMMYY, rowEntries.PartCode, rowEntries.Analytic1Code, rowEntries.Analytic2Code), "EntriesEngine")
                                                End If
                                            End If
                                        End If
                                    End While
                                End With
                            End Using
                        End With
                    End Using
                End With
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns the shared key for one posting side, creating and validating it on first use. Rules,
    ''' in order: the account is present, exists in the cache and is a leaf; the currency is present
    ''' and listed for the account; a partner is present exactly when the account requires one; each
    ''' analytic is present exactly when the account requires it and exists in its group. IsDebit
    ''' only selects debit or credit wording.
    ''' </summary>
    Private Function AddRowElementForVerifyRemains(SyntAccountCode As String, PartCode As String,
                                                   Analytic1Code As String, Analytic2Code As String,
                                                   CurrCode As String, IsDebit As Boolean,
                                                   IsForDelete As Boolean) As VerifyRow
        ' A key matching on all five fields is returned as is, without re-validation and whatever
        ' IsDebit or IsForDelete are. The same account, partner, analytics and currency used by
        ' several postings therefore share one key.
        For Each row As VerifyRow In ListOfVerifyingRemains
            If row.SyntAccountCode = SyntAccountCode AndAlso row.PartCode = PartCode AndAlso
               row.CurrCode = CurrCode AndAlso
               row.Analytic1Code = Analytic1Code AndAlso row.Analytic2Code = Analytic2Code Then _
                Return row
        Next

        ' Создаём новый элемент списка
        Dim newrow As New VerifyRow
        ' Добавляем указанные параметры
        With newrow
            ' Счет
            .SyntAccountCode = SyntAccountCode
            ' Codes are stored exactly as passed, so the lookup above matches on these raw values.
            .PartCode = PartCode
            .Analytic1Code = Analytic1Code
            .Analytic2Code = Analytic2Code
            .CurrCode = CurrCode

            ' Проверяем счет и добавляем его тип в список
            If String.IsNullOrWhiteSpace(.SyntAccountCode) Then _
                Throw New ASException(
                    String.Format(If(IsDebit, Resources.CnvrsDbAccountIsEmpty, Resources.CnvrsCrAccountIsEmpty), .SyntAccountCode.Trim),
                    "EntriesEngine")

            ' Account attributes come from the BOS cache rather than a database query.
            Dim acc = BOS.Cache.Accounts.GetAccountByCode(.SyntAccountCode, True)
            If acc Is Nothing Then _
                Throw New ASException(String.Format(Resources.AccountIsNotExistChartOfAccounts, .SyntAccountCode.Trim), "EntriesEngine")

            ' Type, off-balance flag and path are copied before the leaf test. VerifyRemains uses
            ' the type, and AddEntryInner uses the flag and path.
            .SyntAccountType = acc.Type
            .SyntAccountOffBalance = acc.OffBalance
            .SyntAccountPath = acc.Path

            ' Accounts that have sub-accounts cannot take postings.
            If Not acc.Leaf Then _
                Throw New ASException(String.Format(Resources.ErrEntEnAccIsAccumulate, .SyntAccountCode.Trim), "EntriesEngine")

            ' Проверяем валюту
            If String.IsNullOrWhiteSpace(.CurrCode) Then _
                Throw New ASException(If(IsDebit, Resources.CnvrsDbCurrIsEmpty, Resources.CnvrsCrCurrIsEmpty),
                                      "EntriesEngine")

            ' InStr returns a 1-based position, or 0 when the code is not found in CurrString. A
            ' currency is accepted when its code occurs anywhere in that string.
            If InStr(1, acc.CurrString, .CurrCode) <= 0 Then _
                Throw New ASException(String.Format(Resources.ErrEntEnAccHavntCurCode, .SyntAccountCode.Trim, .CurrCode),
                                      "EntriesEngine")

            ' Проверяем партнёра
            If acc.Ident Then
                ' A partner is mandatory for accounts flagged Ident, and any partner code on other
                ' accounts is rejected below.
                If String.IsNullOrWhiteSpace(PartCode) Then _
                    Throw New ASException(
                        If(IsDebit, Resources.CnvrsDbPartnerIsEmpty, Resources.CnvrsCrPartnerIsEmpty),
                        "EntriesEngine")
                ' On the delete path the partner is not looked up here. UpdateAccRest puts the
                ' stored ID on the key instead.
                If Not IsForDelete Then .PartID = GetPartnerIDFromCode(BOS, PartCode, Nothing, True)
            ElseIf Not String.IsNullOrWhiteSpace(PartCode) Then
                Throw New ASException(String.Format(Resources.ErrEntEnAccHavntPartIdent, .SyntAccountCode,
                                                    PartCode.Trim), "EntriesEngine")
            End If

            ' Проверяем аналитику 1
            If acc.Analytic1 Then
                If String.IsNullOrWhiteSpace(Analytic1Code) Then _
                    Throw New ASException(
                        If(IsDebit, Resources.DbAnalytic1IsEmpty, Resources.CrAnalytic1IsEmpty),
                        "EntriesEngine")
                ' The code must exist in analytic group 1. A missing code throws
                ' Analytic1CodeIsNotExist.
                Dim GP = BOS.Cache.AnalyticGroup1.GetAnalyticGroup1ByCode(Analytic1Code, True)
                If GP Is Nothing Then _
                    Throw New ASException(String.Format(Resources.Analytic1CodeIsNotExist, Analytic1Code))
            ElseIf Not String.IsNullOrWhiteSpace(Analytic1Code) Then
                ' An analytic 1 code on an account without analytic 1 is rejected rather than
                ' ignored.
                Throw New ASException(String.Format(Resources.ErrEntEnAccHavntAnalytic1, .SyntAccountCode,
                                                    Analytic1Code.Trim), "EntriesEngine")
            End If

            ' Проверяем аналитику 2
            If acc.Analytic2 Then
                If String.IsNullOrWhiteSpace(Analytic2Code) Then _
                    Throw New ASException(
                        If(IsDebit, Resources.DbAnalytic2IsEmpty, Resources.CrAnalytic2IsEmpty),
                        "EntriesEngine")
                ' Analytic 2 follows the same rule against group 2.
                Dim GP = BOS.Cache.AnalyticGroup2.GetAnalyticGroup2ByCode(Analytic2Code, True)
                If GP Is Nothing Then _
                    Throw New ASException(String.Format(Resources.Analytic2CodeIsNotExist, Analytic2Code))
            ElseIf Not String.IsNullOrWhiteSpace(Analytic2Code) Then
                Throw New ASException(String.Format(Resources.ErrEntEnAccHavntAnalytic2, .SyntAccountCode,
                                                    Analytic2Code.Trim), "EntriesEngine")
            End If
        End With

        ' Добавляем строку в список проверяемых остатков
        ListOfVerifyingRemains.Add(newrow)

        ' The new key was appended just above, so later calls with the same five values get this
        ' same object.
        Return newrow
    End Function

    ''' <summary>
    ''' Grid row for one posting. Setters of codes and sums reset validation bits only when the
    ''' value actually changes, and the per-property validators registered in the shared constructor
    ''' report problems through ErrorInfo instead of throwing. Besides the posting data it carries
    ''' display names, partner IDs and, per column, template and read-only properties.
    ''' </summary>
    Public Class EntriesRow
        Inherits DocumentGridRow

        ''' <summary>
        ''' Sequence number within the document. Store assigns it from 1, and Load reads it back.
        ''' </summary>
        Public Property Trans As Int16
        ''' <summary>
        ''' An empty Op is replaced with "M" when the row goes through AddEntryInner.
        ''' </summary>
        Public Property Op As String = ""

        Private _SyntAccountCodeDb As String = String.Empty
        Public Property SyntAccountCodeDb As String
            Get
                Return _SyntAccountCodeDb
            End Get
            Set(value As String)
                ' Changing the debit account also resets the bits of the debit partner, analytics
                ' and currency, because whether those are required depends on the account.
                If _SyntAccountCodeDb <> value Then
                    ResetForceValidationBit({"SyntAccountCodeDb", "PartCodeDb", "Analytic1CodeDb", "Analytic2CodeDb", "CurrCodeDb"})
                    _SyntAccountCodeDb = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Filled from the account by AddEntryInner and by UpdateRemByEntry, not by the grid.
        ''' </summary>
        Public Property SyntAccountOffBalanceDb As Boolean
        Public Property SyntAccountPathDb As String = ""

        Private _SyntAccountCodeCr As String = String.Empty
        Public Property SyntAccountCodeCr As String
            Get
                Return _SyntAccountCodeCr
            End Get
            Set(value As String)
                ' The credit account resets its dependent credit fields in the same way.
                If _SyntAccountCodeCr <> value Then
                    ResetForceValidationBit({"SyntAccountCodeCr", "PartCodeCr", "Analytic1CodeCr", "Analytic2CodeCr", "CurrCodeCr"})
                    _SyntAccountCodeCr = value
                End If
            End Set
        End Property

        Public Property SyntAccountOffBalanceCr As Boolean
        Public Property SyntAccountPathCr As String = ""
        ''' <summary>
        ''' -1 means no partner. Store reconciles these IDs with the partner codes before writing.
        ''' </summary>
        Public Property PartDbID As Integer = -1
        Public Property PartCrID As Integer = -1

        ''' <summary>
        ''' Partner, analytic, currency and sum setters each reset only their own bit.
        ''' </summary>
        Private _PartCodeDb As String = String.Empty
        Public Property PartCodeDb As String
            Get
                Return _PartCodeDb
            End Get
            Set(value As String)
                If _PartCodeDb <> value Then
                    ResetForceValidationBit("PartCodeDb")
                    _PartCodeDb = value
                End If
            End Set
        End Property

        Private _PartCodeCr As String = String.Empty
        Public Property PartCodeCr As String
            Get
                Return _PartCodeCr
            End Get
            Set(value As String)
                If _PartCodeCr <> value Then
                    ResetForceValidationBit("PartCodeCr")
                    _PartCodeCr = value
                End If
            End Set
        End Property

        Public Property PartNameDb As String = ""
        Public Property PartNameCr As String = ""

        Private _Analytic1CodeDb As String = String.Empty
        Public Property Analytic1CodeDb As String
            Get
                Return _Analytic1CodeDb
            End Get
            Set(value As String)
                If _Analytic1CodeDb <> value Then
                    ResetForceValidationBit("Analytic1CodeDb")
                    _Analytic1CodeDb = value
                End If
            End Set
        End Property

        Private _Analytic2CodeDb As String = String.Empty
        Public Property Analytic2CodeDb As String
            Get
                Return _Analytic2CodeDb
            End Get
            Set(value As String)
                If _Analytic2CodeDb <> value Then
                    ResetForceValidationBit("Analytic2CodeDb")
                    _Analytic2CodeDb = value
                End If
            End Set
        End Property

        Private _Analytic1CodeCr As String = String.Empty
        Public Property Analytic1CodeCr As String
            Get
                Return _Analytic1CodeCr
            End Get
            Set(value As String)
                If _Analytic1CodeCr <> value Then
                    ResetForceValidationBit("Analytic1CodeCr")
                    _Analytic1CodeCr = value
                End If
            End Set
        End Property

        Private _Analytic2CodeCr As String = String.Empty
        Public Property Analytic2CodeCr As String
            Get
                Return _Analytic2CodeCr
            End Get
            Set(value As String)
                If _Analytic2CodeCr <> value Then
                    ResetForceValidationBit("Analytic2CodeCr")
                    _Analytic2CodeCr = value
                End If
            End Set
        End Property

        Public Property Analytic1NameDb As String = String.Empty
        Public Property Analytic2NameDb As String = String.Empty
        Public Property Analytic1NameCr As String = String.Empty
        Public Property Analytic2NameCr As String = String.Empty

        Private _CurrCodeDb As String = String.Empty
        Public Property CurrCodeDb As String
            Get
                Return _CurrCodeDb
            End Get
            Set(value As String)
                If _CurrCodeDb <> value Then
                    ResetForceValidationBit("CurrCodeDb")
                    _CurrCodeDb = value
                End If
            End Set
        End Property

        Private _CurrCodeCr As String = String.Empty
        Public Property CurrCodeCr As String
            Get
                Return _CurrCodeCr
            End Get
            Set(value As String)
                If _CurrCodeCr <> value Then
                    ResetForceValidationBit("CurrCodeCr")
                    _CurrCodeCr = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Sum in national currency.
        ''' </summary>
        Private _SummNCC As Decimal = 0
        ''' <summary>
        ''' The grid column attribute marks this sum as a grid column named SummNCC.
        ''' </summary>
        <DocumentGridColumn("SummNCC")>
        Public Property SummNCC As Decimal
            Get
                Return _SummNCC
            End Get
            Set(value As Decimal)
                If _SummNCC <> value Then
                    ResetForceValidationBit("SummNCC")
                    _SummNCC = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Sum in the posting's foreign currency. It may be zero only for ops R, C, O and I (see
        ''' ValidateSumm).
        ''' </summary>
        Private _SummCurr As Decimal = 0
        <DocumentGridColumn("SummCurr")>
        Public Property SummCurr As Decimal
            Get
                Return _SummCurr
            End Get
            Set(value As Decimal)
                If _SummCurr <> value Then
                    ResetForceValidationBit("SummCurr")
                    _SummCurr = value
                End If
            End Set
        End Property

        Public Property Comment As String = String.Empty

        Public Property IsSystemGenerated As Boolean = False

        ''' <summary>
        ''' Template row number plus, for each editable column, a template string (Pat) and a
        ''' read-only flag. Clone and Compare ignore all of these.
        ''' </summary>
        Public Property PatRowNum As Integer
        Public Property SyntAccountCodeDbPat As String = String.Empty
        Public Property SyntAccountCodeDbIsReadOnly As Boolean = False
        Public Property SyntAccountCodeDbRoot As String = String.Empty
        Public Property SyntAccountCodeCrPat As String = String.Empty
        Public Property SyntAccountCodeCrIsReadOnly As Boolean = False
        Public Property SyntAccountCodeCrRoot As String = String.Empty
        Public Property PartCodeDbPat As String = String.Empty
        Public Property PartCodeDbIsReadOnly As Boolean = False
        Public Property Analytic1CodeDbPat As String = String.Empty
        Public Property Analytic1CodeDbIsReadOnly As Boolean = False
        Public Property Analytic2CodeDbPat As String = String.Empty
        Public Property Analytic2CodeDbIsReadOnly As Boolean = False
        Public Property PartCodeCrPat As String = String.Empty
        Public Property PartCodeCrIsReadOnly As Boolean = False
        Public Property Analytic1CodeCrPat As String = String.Empty
        Public Property Analytic1CodeCrIsReadOnly As Boolean = False
        Public Property Analytic2CodeCrPat As String = String.Empty
        Public Property Analytic2CodeCrIsReadOnly As Boolean = False
        Public Property CurrCodeDbPat As String = String.Empty
        Public Property CurrCodeDbIsReadOnly As Boolean = False
        Public Property CurrCodeCrPat As String = String.Empty
        Public Property CurrCodeCrIsReadOnly As Boolean = False
        Public Property SummNCCPat As String = String.Empty
        Public Property SummNCCIsReadOnly As Boolean = False
        Public Property SummCurrPat As String = String.Empty
        Public Property SummCurrIsReadOnly As Boolean = False
        Public Property CommentPat As String = String.Empty
        Public Property CommentIsReadOnly As Boolean = False

        ''' <summary>
        ''' Registers the validators once for the type. Both sum properties map to ValidateSumm, so
        ''' editing either sum re-checks them as a pair.
        ''' </summary>
        Shared Sub New()
            RegisterPropertyValidators(GetType(EntriesRow), True, New Dictionary(Of String, Action(Of DocumentGridRow, ErrorInfo)) From {
                {"SyntAccountCodeDb", Sub(row As DocumentGridRow, info As ErrorInfo) ValidateAccountDb(DirectCast(row, EntriesRow), info)},
                {"SyntAccountCodeCr", Sub(row As DocumentGridRow, info As ErrorInfo) ValidateAccountCr(DirectCast(row, EntriesRow), info)},
                {"CurrCodeDb", Sub(row As DocumentGridRow, info As ErrorInfo) ValidateCurrDb(DirectCast(row, EntriesRow), info)},
                {"CurrCodeCr", Sub(row As DocumentGridRow, info As ErrorInfo) ValidateCurrCr(DirectCast(row, EntriesRow), info)},
                {"PartCodeDb", Sub(row As DocumentGridRow, info As ErrorInfo) ValidatePartDb(DirectCast(row, EntriesRow), info)},
                {"Analytic1CodeDb", Sub(row As DocumentGridRow, info As ErrorInfo) ValidateAnalytic1Db(DirectCast(row, EntriesRow), info)},
                {"Analytic2CodeDb", Sub(row As DocumentGridRow, info As ErrorInfo) ValidateAnalytic2Db(DirectCast(row, EntriesRow), info)},
                {"PartCodeCr", Sub(row As DocumentGridRow, info As ErrorInfo) ValidatePartCr(DirectCast(row, EntriesRow), info)},
                {"Analytic1CodeCr", Sub(row As DocumentGridRow, info As ErrorInfo) ValidateAnalytic1Cr(DirectCast(row, EntriesRow), info)},
                {"Analytic2CodeCr", Sub(row As DocumentGridRow, info As ErrorInfo) ValidateAnalytic2Cr(DirectCast(row, EntriesRow), info)},
                {"SummCurr", Sub(row As DocumentGridRow, info As ErrorInfo) ValidateSumm(DirectCast(row, EntriesRow), info)},
                {"SummNCC", Sub(row As DocumentGridRow, info As ErrorInfo) ValidateSumm(DirectCast(row, EntriesRow), info)}
            })
        End Sub

        ''' <summary>
        ''' Binds the row to its persistable object. The validators reach BOS through PO.BOSBase.
        ''' </summary>
        Public Sub New(po As PersistableObject)
            MyBase.New(po)
        End Sub

        ''' <summary>
        ''' Copies posting data and account attributes into a new row bound to PO. Partner IDs
        ''' (reset to -1), display names and template fields are not copied.
        ''' </summary>
        Public Function Clone(PO As PersistableObject) As EntriesRow
            Dim row As New EntriesRow(PO) With {
                .SyntAccountCodeDb = SyntAccountCodeDb,
                .SyntAccountCodeCr = SyntAccountCodeCr,
                .SyntAccountOffBalanceDb = SyntAccountOffBalanceDb,
                .SyntAccountOffBalanceCr = SyntAccountOffBalanceCr,
                .SyntAccountPathDb = SyntAccountPathDb,
                .SyntAccountPathCr = SyntAccountPathCr,
                .PartCodeDb = PartCodeDb,
                .PartCodeCr = PartCodeCr,
                .Analytic1CodeDb = Analytic1CodeDb,
                .Analytic2CodeDb = Analytic2CodeDb,
                .Analytic1CodeCr = Analytic1CodeCr,
                .Analytic2CodeCr = Analytic2CodeCr,
                .CurrCodeDb = CurrCodeDb,
                .CurrCodeCr = CurrCodeCr,
                .SummCurr = SummCurr,
                .SummNCC = SummNCC,
                .Comment = Comment,
                .Op = Op,
                .IsSystemGenerated = IsSystemGenerated,
                .Trans = Trans
            }
            Return row
        End Function

        ''' <summary>
        ''' Content equality over codes, sums, comment and Op. Trans, partner IDs and display names
        ''' are not compared. For the system-generated flag, (Not key) Xor this is True when both
        ''' are equal: two True values give True, and True against False gives False.
        ''' </summary>
        Public Function Compare(key As EntriesRow) As Boolean
            Return key.SyntAccountCodeDb = SyntAccountCodeDb AndAlso
                   key.SyntAccountCodeCr = SyntAccountCodeCr AndAlso
                   key.PartCodeDb = PartCodeDb AndAlso
                   key.PartCodeCr = PartCodeCr AndAlso
                   key.Analytic1CodeDb = Analytic1CodeDb AndAlso
                   key.Analytic2CodeDb = Analytic2CodeDb AndAlso
                   key.Analytic1CodeCr = Analytic1CodeCr AndAlso
                   key.Analytic2CodeCr = Analytic2CodeCr AndAlso
                   key.CurrCodeDb = CurrCodeDb AndAlso
                   key.CurrCodeCr = CurrCodeCr AndAlso
                   key.SummCurr = SummCurr AndAlso
                   key.SummNCC = SummNCC AndAlso
                   key.Comment = Comment AndAlso
                   key.Op = Op AndAlso
                   (Not key.IsSystemGenerated Xor IsSystemGenerated)
        End Function

        ''' <summary>
        ''' Whole-row validation. It may first align the sums, then validates the debit cell and the
        ''' credit cell, stopping at the first critical error with a side-specific message, and
        ''' finally applies the one-foreign-currency rule used by AddEntryInner.
        ''' </summary>
        Protected Overrides Sub OnValidate(info As ErrorInfo)
            If Not IsNothing(PO.BOSBase) Then
                ' When both sides are NCC the two sums must agree, and SummCurr wins. SummCurr 150
                ' with SummNCC 100 sets SummNCC to 150. This changes the row during validation.
                If (CurrCodeDb = PO.BOSBase.NCC AndAlso CurrCodeCr = PO.BOSBase.NCC) _
                    And SummCurr <> SummNCC Then
                    SummNCC = SummCurr
                End If
                ' The debit cell is checked first. A critical result replaces the text with a
                ' generic debit-side message.
                PropertyValidator.ValidateEntriesCell(CType(PO.BOSBase, BusinessObjectsServer), EntriesDropDownContent.Acc, info, SyntAccountCodeDb,
                                    SyntAccountCodeDbPat, PartCodeDb, "", CurrCodeDb, "", Analytic1CodeDb, "",
                                    Analytic2CodeDb, "", True)
                If info.ErrorType = ErrorType.Critical Then
                    info.ErrorText = Resources.ValidateEntriesRowErrorDb
                    Exit Sub
                End If
                ' Reached only when the debit side produced no critical error.
                PropertyValidator.ValidateEntriesCell(CType(PO.BOSBase, BusinessObjectsServer), EntriesDropDownContent.Acc, info, SyntAccountCodeCr,
                                    SyntAccountCodeCrPat, PartCodeCr, "", CurrCodeCr, "", Analytic1CodeCr, "",
                                    Analytic2CodeCr, "", True)
                If info.ErrorType = ErrorType.Critical Then
                    info.ErrorText = Resources.ValidateEntriesRowErrorCr
                    Exit Sub
                End If

                ' Two different non-NCC currencies give a critical error, as in AddEntryInner.
                If CurrCodeDb <> PO.BOSBase.NCC AndAlso CurrCodeCr <> PO.BOSBase.NCC AndAlso CurrCodeDb <> CurrCodeCr Then
                    info.ErrorType = ErrorType.Critical
                    info.ErrorText = String.Format(Resources.BothCurrAreNotNCC, CurrCodeDb, CurrCodeCr)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Flags an empty debit account. When a code is present it must also be a leaf account.
        ''' </summary>
        Private Shared Sub ValidateAccountDb(row As EntriesRow, info As ErrorInfo)
            PropertyValidators.EmptyStringValidate(row.SyntAccountCodeDb, info, Resources.DbAcc)
            If Not IsNothing(row.PO.BOSBase) AndAlso Not String.IsNullOrWhiteSpace(row.SyntAccountCodeDb) Then _
                PropertyValidator.ValidateLeafAccount(CType(row.PO.BOSBase, BusinessObjectsServer), row.SyntAccountCodeDb, info, True)
        End Sub

        ''' <summary>
        ''' Credit-side counterpart of ValidateAccountDb.
        ''' </summary>
        Private Shared Sub ValidateAccountCr(row As EntriesRow, info As ErrorInfo)
            PropertyValidators.EmptyStringValidate(row.SyntAccountCodeCr, info, Resources.CrAcc)
            If Not IsNothing(row.PO.BOSBase) AndAlso Not String.IsNullOrWhiteSpace(row.SyntAccountCodeCr) Then _
                PropertyValidator.ValidateLeafAccount(CType(row.PO.BOSBase, BusinessObjectsServer), row.SyntAccountCodeCr, info, True)
        End Sub

        ''' <summary>
        ''' Flags an empty currency, and checks the cache only when that check did not already give
        ''' a critical error. An unknown code then becomes critical.
        ''' </summary>
        Private Shared Sub ValidateCurrDb(row As EntriesRow, info As ErrorInfo)
            PropertyValidators.EmptyStringValidate(row.CurrCodeDb, info, QuataVik.Core.Resources.CurrDb)
            If Not IsNothing(row.PO.BOSBase) AndAlso info.ErrorType <> ErrorType.Critical Then
                Dim cur = CType(row.PO.BOSBase, BusinessObjectsServer).Cache.Currencies.GetCurrencyByCode(row.CurrCodeDb, True)
                If cur Is Nothing Then
                    info.ErrorType = ErrorType.Critical
                    info.ErrorText = String.Format(QuataVik.Core.Resources.ValidateEntriesRowInvalidCurrCode, row.CurrCodeDb)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Credit-side counterpart of ValidateCurrDb.
        ''' </summary>
        Private Shared Sub ValidateCurrCr(row As EntriesRow, info As ErrorInfo)
            PropertyValidators.EmptyStringValidate(row.CurrCodeCr, info, QuataVik.Core.Resources.CurrCr)
            If Not IsNothing(row.PO.BOSBase) AndAlso info.ErrorType <> ErrorType.Critical Then
                Dim cur = CType(row.PO.BOSBase, BusinessObjectsServer).Cache.Currencies.GetCurrencyByCode(row.CurrCodeCr, True)
                If cur Is Nothing Then
                    info.ErrorType = ErrorType.Critical
                    info.ErrorText = String.Format(QuataVik.Core.Resources.ValidateEntriesRowInvalidCurrCode, row.CurrCodeCr)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Grid version of the partner rule in AddRowElementForVerifyRemains. An Ident account
        ''' without a partner is critical. A given partner must pass ValidatePartner, and is then
        ''' critical if the account is not Ident. With no debit account yet, only the partner code
        ''' itself is checked.
        ''' </summary>
        Private Shared Sub ValidatePartDb(row As EntriesRow, info As ErrorInfo)
            If IsNothing(row.PartCodeDb) Then row.PartCodeDb = ""

            If Not IsNothing(row.PO.BOSBase) Then
                If String.IsNullOrWhiteSpace(row.PartCodeDb) Then
                    If Not String.IsNullOrWhiteSpace(row.SyntAccountCodeDb) Then
                        Dim acc = CType(row.PO.BOSBase, BusinessObjectsServer).Cache.Accounts.GetAccountByCode(row.SyntAccountCodeDb, True)
                        If acc IsNot Nothing AndAlso acc.Ident Then
                            info.ErrorType = ErrorType.Critical
                            info.ErrorText = String.Format(Resources.ErrEntEnAccHavePartIdent, row.SyntAccountCodeDb)
                        End If
                    End If
                Else
                    ' An invalid partner replaces the text with a message naming the code, and the
                    ' account test is skipped.
                    PropertyValidator.ValidatePartner(CType(row.PO.BOSBase, BusinessObjectsServer), row.PartCodeDb, info, True)
                    If info.ErrorType = ErrorType.Critical Then
                        info.ErrorText = String.Format(Resources.ValidateEntriesRowInvalidPartner, row.PartCodeDb)
                    ElseIf Not String.IsNullOrWhiteSpace(row.SyntAccountCodeDb) Then
                        Dim acc = CType(row.PO.BOSBase, BusinessObjectsServer).Cache.Accounts.GetAccountByCode(row.SyntAccountCodeDb, True)
                        If acc IsNot Nothing AndAlso Not acc.Ident Then
                            info.ErrorType = ErrorType.Critical
                            info.ErrorText = String.Format(Resources.ErrEntEnAccHavntPartIdent, row.SyntAccountCodeDb, row.PartCodeDb)
                        End If
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Analytic 1 on the debit side follows the same pattern: required exactly when the account
        ''' has Analytic1, and a given code must pass ValidateAnalytic1 first.
        ''' </summary>
        Private Shared Sub ValidateAnalytic1Db(row As EntriesRow, info As ErrorInfo)
            If IsNothing(row.Analytic1CodeDb) Then row.Analytic1CodeDb = ""

            If Not IsNothing(row.PO.BOSBase) Then
                If String.IsNullOrWhiteSpace(row.Analytic1CodeDb) Then
                    If Not String.IsNullOrWhiteSpace(row.SyntAccountCodeDb) Then
                        Dim acc = CType(row.PO.BOSBase, BusinessObjectsServer).Cache.Accounts.GetAccountByCode(row.SyntAccountCodeDb, True)
                        If acc IsNot Nothing AndAlso acc.Analytic1 Then
                            info.ErrorType = ErrorType.Critical
                            info.ErrorText = String.Format(Resources.ErrEntEnAccHaveAnalytic1, row.SyntAccountCodeDb)
                        End If
                    End If
                Else
                    PropertyValidator.ValidateAnalytic1(CType(row.PO.BOSBase, BusinessObjectsServer), row.Analytic1CodeDb, info, True)
                    If info.ErrorType = ErrorType.Critical Then
                        info.ErrorText = String.Format(Resources.ValidateEntriesRowInvalidAnalytic1, row.Analytic1CodeDb)
                    ElseIf Not String.IsNullOrWhiteSpace(row.SyntAccountCodeDb) Then
                        Dim acc = CType(row.PO.BOSBase, BusinessObjectsServer).Cache.Accounts.GetAccountByCode(row.SyntAccountCodeDb, True)
                        If acc IsNot Nothing AndAlso Not acc.Analytic1 Then
                            info.ErrorType = ErrorType.Critical
                            info.ErrorText = String.Format(Resources.ErrEntEnAccHavntAnalytic1, row.SyntAccountCodeDb, row.Analytic1CodeDb)
                        End If
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Analytic 2 on the debit side, checked the same way against the account's Analytic2 flag.
        ''' </summary>
        Private Shared Sub ValidateAnalytic2Db(row As EntriesRow, info As ErrorInfo)
            If IsNothing(row.Analytic2CodeDb) Then row.Analytic2CodeDb = ""

            If Not IsNothing(row.PO.BOSBase) Then
                If String.IsNullOrWhiteSpace(row.Analytic2CodeDb) Then
                    If Not String.IsNullOrWhiteSpace(row.SyntAccountCodeDb) Then
                        Dim acc = CType(row.PO.BOSBase, BusinessObjectsServer).Cache.Accounts.GetAccountByCode(row.SyntAccountCodeDb, True)
                        If acc IsNot Nothing AndAlso acc.Analytic2 Then
                            info.ErrorType = ErrorType.Critical
                            info.ErrorText = String.Format(Resources.ErrEntEnAccHaveAnalytic2, row.SyntAccountCodeDb)
                        End If
                    End If
                Else
                    PropertyValidator.ValidateAnalytic2(CType(row.PO.BOSBase, BusinessObjectsServer), row.Analytic2CodeDb, info, True)
                    If info.ErrorType = ErrorType.Critical Then
                        info.ErrorText = String.Format(Resources.ValidateEntriesRowInvalidAnalytic2, row.Analytic2CodeDb)
                    ElseIf Not String.IsNullOrWhiteSpace(row.SyntAccountCodeDb) Then
                        Dim acc = CType(row.PO.BOSBase, BusinessObjectsServer).Cache.Accounts.GetAccountByCode(row.SyntAccountCodeDb, True)
                        If acc IsNot Nothing AndAlso Not acc.Analytic2 Then
                            info.ErrorType = ErrorType.Critical
                            info.ErrorText = String.Format(Resources.ErrEntEnAccHavntAnalytic2, row.SyntAccountCodeDb, row.Analytic2CodeDb)
                        End If
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Credit-side partner rule, mirroring ValidatePartDb with the credit account.
        ''' </summary>
        Private Shared Sub ValidatePartCr(row As EntriesRow, info As ErrorInfo)
            If IsNothing(row.PartCodeCr) Then row.PartCodeCr = ""

            If Not IsNothing(row.PO.BOSBase) Then
                If String.IsNullOrWhiteSpace(row.PartCodeCr) Then
                    If Not String.IsNullOrWhiteSpace(row.SyntAccountCodeCr) Then
                        Dim acc = CType(row.PO.BOSBase, BusinessObjectsServer).Cache.Accounts.GetAccountByCode(row.SyntAccountCodeCr, True)
                        If acc IsNot Nothing AndAlso acc.Ident Then
                            info.ErrorType = ErrorType.Critical
                            info.ErrorText = String.Format(Resources.ErrEntEnAccHavePartIdent, row.SyntAccountCodeCr)
                        End If
                    End If
                Else
                    PropertyValidator.ValidatePartner(CType(row.PO.BOSBase, BusinessObjectsServer), row.PartCodeCr, info, True)
                    If info.ErrorType = ErrorType.Critical Then
                        info.ErrorText = String.Format(Resources.ValidateEntriesRowInvalidPartner, row.PartCodeCr)
                    ElseIf Not String.IsNullOrWhiteSpace(row.SyntAccountCodeCr) Then
                        Dim acc = CType(row.PO.BOSBase, BusinessObjectsServer).Cache.Accounts.GetAccountByCode(row.SyntAccountCodeCr, True)
                        If acc IsNot Nothing AndAlso Not acc.Ident Then
                            info.ErrorType = ErrorType.Critical
                            info.ErrorText = String.Format(Resources.ErrEntEnAccHavntPartIdent, row.SyntAccountCodeCr, row.PartCodeCr)
                        End If
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Credit-side analytic 1 rule, mirroring ValidateAnalytic1Db.
        ''' </summary>
        Private Shared Sub ValidateAnalytic1Cr(row As EntriesRow, info As ErrorInfo)
            If IsNothing(row.Analytic1CodeCr) Then row.Analytic1CodeCr = ""

            If Not IsNothing(row.PO.BOSBase) Then
                If String.IsNullOrWhiteSpace(row.Analytic1CodeCr) Then
                    If Not String.IsNullOrWhiteSpace(row.SyntAccountCodeCr) Then
                        Dim acc = CType(row.PO.BOSBase, BusinessObjectsServer).Cache.Accounts.GetAccountByCode(row.SyntAccountCodeCr, True)
                        If acc IsNot Nothing AndAlso acc.Analytic1 Then
                            info.ErrorType = ErrorType.Critical
                            info.ErrorText = String.Format(Resources.ErrEntEnAccHaveAnalytic1, row.SyntAccountCodeCr)
                        End If
                    End If
                Else
                    PropertyValidator.ValidateAnalytic1(CType(row.PO.BOSBase, BusinessObjectsServer), row.Analytic1CodeCr, info, True)
                    If info.ErrorType = ErrorType.Critical Then
                        info.ErrorText = String.Format(Resources.ValidateEntriesRowInvalidAnalytic1, row.Analytic1CodeCr)
                    ElseIf Not String.IsNullOrWhiteSpace(row.SyntAccountCodeCr) Then
                        Dim acc = CType(row.PO.BOSBase, BusinessObjectsServer).Cache.Accounts.GetAccountByCode(row.SyntAccountCodeCr, True)
                        If acc IsNot Nothing AndAlso Not acc.Analytic1 Then
                            info.ErrorType = ErrorType.Critical
                            info.ErrorText = String.Format(Resources.ErrEntEnAccHavntAnalytic1, row.SyntAccountCodeCr, row.Analytic1CodeCr)
                        End If
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Credit-side analytic 2 rule, mirroring ValidateAnalytic2Db.
        ''' </summary>
        Private Shared Sub ValidateAnalytic2Cr(row As EntriesRow, info As ErrorInfo)
            If IsNothing(row.Analytic2CodeCr) Then row.Analytic2CodeCr = ""

            If Not IsNothing(row.PO.BOSBase) Then
                If String.IsNullOrWhiteSpace(row.Analytic2CodeCr) Then
                    If Not String.IsNullOrWhiteSpace(row.SyntAccountCodeCr) Then
                        Dim acc = CType(row.PO.BOSBase, BusinessObjectsServer).Cache.Accounts.GetAccountByCode(row.SyntAccountCodeCr, True)
                        If acc IsNot Nothing AndAlso acc.Analytic2 Then
                            info.ErrorType = ErrorType.Critical
                            info.ErrorText = String.Format(Resources.ErrEntEnAccHaveAnalytic2, row.SyntAccountCodeCr)
                        End If
                    End If
                Else
                    PropertyValidator.ValidateAnalytic2(CType(row.PO.BOSBase, BusinessObjectsServer), row.Analytic2CodeCr, info, True)
                    If info.ErrorType = ErrorType.Critical Then
                        info.ErrorText = String.Format(Resources.ValidateEntriesRowInvalidAnalytic2, row.Analytic2CodeCr)
                    ElseIf Not String.IsNullOrWhiteSpace(row.SyntAccountCodeCr) Then
                        Dim acc = CType(row.PO.BOSBase, BusinessObjectsServer).Cache.Accounts.GetAccountByCode(row.SyntAccountCodeCr, True)
                        If acc IsNot Nothing AndAlso Not acc.Analytic2 Then
                            info.ErrorType = ErrorType.Critical
                            info.ErrorText = String.Format(Resources.ErrEntEnAccHavntAnalytic2, row.SyntAccountCodeCr, row.Analytic2CodeCr)
                        End If
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Grid form of the sum rules in AddEntryInner, reported as critical errors instead of
        ''' exceptions. A zero NCC sum under IgnoreEntrSumZero passes here, whereas AddEntryInner
        ''' then drops the posting.
        ''' </summary>
        Private Shared Sub ValidateSumm(row As EntriesRow, info As ErrorInfo)
            If Not IsNothing(row.PO.BOSBase) Then
                ' Same alignment as in OnValidate: with both sides in NCC, SummNCC is set to
                ' SummCurr before the zero tests.
                If (row.CurrCodeDb = row.PO.BOSBase.NCC AndAlso row.CurrCodeCr = row.PO.BOSBase.NCC) _
                    And row.SummCurr <> row.SummNCC Then
                    row.SummNCC = row.SummCurr
                End If

                ' A zero NCC sum is critical unless IgnoreEntrSumZero is set.
                If row.SummNCC = 0 Then
                    If Not CType(row.PO.BOSBase, BusinessObjectsServer).Params.IgnoreEntrSumZero Then
                        info.ErrorType = ErrorType.Critical
                        info.ErrorText = Resources.EntriesSumIsZero
                    End If
                ElseIf row.SummCurr = 0 Then
                    If row.Op.Inlist("R", "C", "O", "I") Then
                        If row.CurrCodeDb = row.PO.BOSBase.NCC AndAlso row.CurrCodeCr = row.PO.BOSBase.NCC Then
                            info.ErrorType = ErrorType.Critical
                            info.ErrorText = Resources.ForRvlBothCurrIsNCC
                        End If
                    ElseIf Not CType(row.PO.BOSBase, BusinessObjectsServer).Params.IgnoreEntrSumZero Then
                        info.ErrorType = ErrorType.Critical
                        info.ErrorText = Resources.CurSumIsZero
                    End If
                ElseIf row.Op = "R" Then
                    ' A non-zero currency sum with Op "R" is critical.
                    info.ErrorType = ErrorType.Critical
                    info.ErrorText = Resources.ForRvlCurSumisntZero
                End If
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Remainder key: account, partner, analytics and currency, plus the account's type,
    ''' off-balance flag and path cached from the chart of accounts. Instances are shared between
    ''' postings through ListOfVerifyingRemains.
    ''' </summary>
    Private Class VerifyRow
        Public Property SyntAccountCode As String = String.Empty
        Public Property SyntAccountType As String = String.Empty
        Public Property SyntAccountOffBalance As Boolean = False
        Public Property SyntAccountPath As String = String.Empty
        ''' <summary>
        ''' -1 means no partner. It stays -1 for accounts not flagged Ident and on the delete path
        ''' until UpdateAccRest sets it.
        ''' </summary>
        Public Property PartID As Integer = -1
        Public Property PartCode As String = String.Empty
        Public Property Analytic1Code As String = String.Empty
        Public Property Analytic2Code As String = String.Empty
        Public Property CurrCode As String = String.Empty
    End Class

    ''' <summary>
    ''' Template for a posting row with every value, sums included, held as a string.
    ''' </summary>
    Public Class PatternRow
        Public Property RowNum As Integer
        Public Property Op As String = ""
        Public Property SyntAccountCodeDb As String = ""
        Public Property SyntAccountCodeCr As String = ""
        Public Property PartCodeDb As String = ""
        Public Property Analytic1CodeDb As String = ""
        Public Property Analytic2CodeDb As String = ""
        Public Property PartCodeCr As String = ""
        Public Property Analytic1CodeCr As String = ""
        Public Property Analytic2CodeCr As String = ""
        Public Property CurrCodeDb As String = ""
        Public Property CurrCodeCr As String = ""
        ''' <summary>
        ''' The sums are strings here, unlike the Decimal sums in EntriesRow.
        ''' </summary>
        Public Property SummNCC As String = ""
        Public Property SummCurr As String = ""
        Public Property Comment As String = ""

        ''' <summary>
        ''' Copies every field except RowNum, which stays 0 in the copy.
        ''' </summary>
        Public Function Clone() As PatternRow
            Dim row As New PatternRow With {
                .SyntAccountCodeDb = SyntAccountCodeDb,
                .SyntAccountCodeCr = SyntAccountCodeCr,
                .PartCodeDb = PartCodeDb,
                .Analytic1CodeDb = Analytic1CodeDb,
                .Analytic2CodeDb = Analytic2CodeDb,
                .PartCodeCr = PartCodeCr,
                .Analytic1CodeCr = Analytic1CodeCr,
                .Analytic2CodeCr = Analytic2CodeCr,
                .CurrCodeDb = CurrCodeDb,
                .CurrCodeCr = CurrCodeCr,
                .SummCurr = SummCurr,
                .SummNCC = SummNCC,
                .Comment = Comment,
                .Op = Op
            }
            Return row
        End Function
    End Class
End Class
