' Holds a group currency revaluation document: a list of account, partner, analytic and currency
' rows whose balances are revalued, plus the income and expense accounts that take positive and
' negative differences. The constructor sets the analytic flags, and Load then reads the document
' through the base class and fills RevaluationList from GROUPREVALUATIONLIST, with joins to
' partners and to the analytic group tables. Store validates the rows and decides whether to keep
' or rebuild the system entries. GenerateSystemEntries builds one entry per nonzero rounded
' amount, and Store inserts the rows through a stored procedure only for a new document before
' calling the base Store. FillBody and ParseBody round-trip the header settings by key, while
' Clone and PrepareToExport copy the same settings into a new document or an exchange object.
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.EntriesEngine
Imports QuataVik.Accountant.BusinessObjects.Exchange

''' <summary>
''' Document subclass whose header settings travel through the body writer and reader, while its
''' specification rows live in a separate table keyed by the document ISN.
''' </summary>
Public Class SyntAccPartGroupRevaluation
    Inherits Document

#Region "Properties"
    ''' <summary>
    ''' Account credited when a row's revaluation is positive; if blank when entries are generated,
    ''' it is overwritten with BOS.Params.IncomeAccount and keeps that value afterwards.
    ''' </summary>
    Public Property IncomeSyntAcc As String = String.Empty
    ''' <summary>
    ''' Account debited when a row's revaluation is negative; if blank at generation it is replaced
    ''' by BOS.Params.ExpensesAccount.
    ''' </summary>
    Public Property ExpenseSyntAcc As String = String.Empty
    ''' <summary>
    ''' The IncAcc partner and analytic codes reach the income side of an entry only when the income
    ''' account in the accounts cache carries the matching Ident, Analytic1 or Analytic2 flag;
    ''' otherwise they are ignored.
    ''' </summary>
    Public Property IncAccAnalyticGroup1 As String = String.Empty
    Public Property IncAccAnalyticGroup2 As String = String.Empty
    Public Property IncAccPartnerCode As String = String.Empty
    ''' <summary>
    ''' The ExpAcc codes follow the same rule against the expense account's flags.
    ''' </summary>
    Public Property ExpAccAnalyticGroup1 As String = String.Empty
    Public Property ExpAccAnalyticGroup2 As String = String.Empty
    Public Property ExpAccPartnerCode As String = String.Empty
    ''' <summary>
    ''' Number of decimal places given to RoundAs for each row's computed revaluation amount.
    ''' </summary>
    Public Property RoundDegree As Integer = 2
    Public Property PrevDayRate As Boolean
    ''' <summary>
    ''' Set once in the constructor and used by Load to decide which analytic columns and joins the
    ''' query includes; both stay False in convert mode.
    ''' </summary>
    Private IsAnalytic1Enabled As Boolean = False
    Private IsAnalytic2Enabled As Boolean = False
    ''' <summary>
    ''' Load queries the table only while this list is empty, so rows already present are neither
    ''' replaced nor duplicated.
    ''' </summary>
    Public Property RevaluationList As New List(Of RevaluationSpecificationRow)
#End Region

#Region "New"
    Public Sub New(bos As BusinessObjectsServer)
        Me.New(bos, Guid.Empty)
    End Sub

    ''' <summary>
    ''' The analytic flags must be set before Load, because Load builds its query from them;
    ''' Guid.Empty means a new document and skips loading.
    ''' </summary>
    Public Sub New(bos As BusinessObjectsServer, isn As Guid)
        MyBase.New(bos, True)
        ' In convert mode the parameters are not read, so no analytic columns are loaded.
        If Not bos.ConvertMode Then
            IsAnalytic1Enabled = bos.Params.AnalyticsCount <> NoAnalyticAccount
            IsAnalytic2Enabled = bos.Params.AnalyticsCount = TwoAnalyticAccount
        End If

        If isn = Guid.Empty Then Return
        Me.Load(isn)
    End Sub
#End Region

#Region "Protected Methods"
    ''' <summary>
    ''' Each key written here is read back by ParseBody under the same name; renaming a key on only
    ''' one side loses that value.
    ''' </summary>
    Protected Overrides Sub FillBody(bodyWriter As QuataVik.Core.DocumentBodyWriter)
        With bodyWriter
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
    ''' The rows in RevaluationList are not part of the body; Load reads them from
    ''' GROUPREVALUATIONLIST.
    ''' </summary>
    Protected Overrides Sub ParseBody(bodyReader As QuataVik.Core.DocumentBodyReader)
        With bodyReader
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
#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Base Load runs first, and then the rows are read from the list table.
    ''' </summary>
    Public Overrides Sub Load(ByVal isn As Guid)
        MyBase.Load(isn)
        If RevaluationList.Count = 0 Then
            Dim revaluateRow As RevaluationSpecificationRow
            ' report holds the ordinal of fPARTID and partname holds the ordinal of fPARTCAPTION.
            Dim curr, acc, report, partname, summa, partcode As Integer
            Dim analytic1, analytic1NAME, analytic2, analytic2NAME, trans As Integer
            Dim sql As String = String.Empty
            Dim tables As String = String.Empty

            Using cm As New SqlClient.SqlCommand
                cm.Connection = BOS.Connection
                With cm
                    ' The SELECT list and the FROM clause are built separately, so each enabled
                    ' analytic adds both its columns and its join. IsNull turns a missing partner
                    ' into empty code and caption strings.
                    sql = " SELECT   LIST.fCUR, LIST.fACC, LIST.fPARTID, LIST.fSUMM, LIST.fTRANS " &
                                        ", IsNull(PART.fPARTCODE, '') AS fPARTCODE, IsNull(PART.fCAPTION, '') AS fPARTCAPTION "
                    tables = "FROM GROUPREVALUATIONLIST AS LIST    LEFT OUTER JOIN PARTNERS AS PART                 ON (LIST.fPARTID = PART.fPARTID) "
                    ' Analytic 1 is joined whenever the analytics count differs from
                    ' NoAnalyticAccount, and analytic 2 only when the count equals
                    ' TwoAnalyticAccount.
                    If IsAnalytic1Enabled Then
                        sql &= ", LIST.fANALYTIC1, IsNull(ANG1.fCAPTION, '') AS fANG1CAPTION "
                        tables &= "   LEFT OUTER JOIN ANALYTICGROUPS1 AS ANG1                 ON (LIST.fANALYTIC1 = ANG1.fCODE) "
                    End If
                    If IsAnalytic2Enabled Then
                        sql &= ", LIST.fANALYTIC2, IsNull(ANG2.fCAPTION, '') AS fANG2CAPTION "
                        tables &= "   LEFT OUTER JOIN ANALYTICGROUPS2 AS ANG2                 ON (LIST.fANALYTIC2 = ANG2.fCODE) "
                    End If
                    ' Ordering by fTRANS returns the rows in the 1, 2, 3… sequence that Store
                    ' assigned when it inserted them.
                    .CommandText = sql & tables & " WHERE fISN = @ISN  ORDER BY fTRANS "
                    .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = isn

                    Using rd As SqlClient.SqlDataReader = .ExecuteReader
                        With rd
                            ' Ordinals are resolved once before the loop, and only for the columns
                            ' this query selected.
                            curr = .GetOrdinal("fCUR")
                            acc = .GetOrdinal("fACC")
                            report = .GetOrdinal("fPARTID")
                            partname = .GetOrdinal("fPARTCAPTION")
                            summa = .GetOrdinal("fSUMM")
                            trans = .GetOrdinal("fTRANS")
                            partcode = .GetOrdinal("fPARTCODE")

                            If IsAnalytic1Enabled Then
                                analytic1 = .GetOrdinal("fANALYTIC1")
                                analytic1NAME = .GetOrdinal("fANG1CAPTION")
                            End If
                            If IsAnalytic2Enabled Then
                                analytic2 = .GetOrdinal("fANALYTIC2")
                                analytic2NAME = .GetOrdinal("fANG2CAPTION")
                            End If

                            While .Read
                                revaluateRow = New RevaluationSpecificationRow(Me)
                                revaluateRow.CurrCode = .GetString(curr)
                                revaluateRow.SyntAcc = .GetString(acc)
                                ' The partner code and caption are read with GetString, which is
                                ' possible because the query's IsNull replaced nulls from the
                                ' outer join.
                                revaluateRow.PartID = .GetInt32(report)
                                revaluateRow.Summa = .GetDecimal(summa)
                                ' fTRANS is read as Int16, matching the SmallInt that Store
                                ' writes.
                                revaluateRow.Trans = .GetInt16(trans)
                                revaluateRow.PartCode = .GetString(partcode)
                                revaluateRow.PartName = .GetString(partname)
                                ' With analytics disabled, the row keeps its empty-string analytic
                                ' defaults.
                                If IsAnalytic1Enabled Then
                                    revaluateRow.Analytic1Code = .GetString(analytic1)
                                    revaluateRow.Analytic1Name = .GetString(analytic1NAME)
                                End If
                                If IsAnalytic2Enabled Then
                                    revaluateRow.Analytic2Code = .GetString(analytic2)
                                    revaluateRow.Analytic2Name = .GetString(analytic2NAME)
                                End If
                                RevaluationList.Add(revaluateRow)
                            End While
                        End With
                    End Using
                End With
            End Using
        End If
    End Sub

    ''' <summary>
    ''' The order matters: strings are cleaned, rows validated, the keep-or-rebuild choice for
    ''' entries made, entries or Summ set, ProcessStoreMode consulted, rows inserted, and only then
    ''' the base Store runs.
    ''' </summary>
    Public Overrides Sub Store(sr As StoreRequest)
        Me.RemoveIllegalChars()

        ' Becomes False only when some row already has revaluation entries dated on or after
        ' DocDate.
        Dim needRegenerateEntries As Boolean = True

        ' Period checks, row validation and the entry-date test are all skipped in convert and
        ' upgrade mode.
        If Not BOS.ConvertMode AndAlso Not BOS.UpgradeMode Then
            BOS.CS.CheckWorkingPeriod(DocDate, True, "Date")

            ' Runs the validators that the shared constructor of RevaluationSpecificationRow
            ' registered for SyntAcc, PartCode and CurrCode.
            DocumentGridRow.ValidateList(Me.RevaluationList, Nothing, Nothing)
            ' A document with no stored entries that is new or draft/deleted gets entries
            ' generated automatically, unless the caller asked to regenerate, delete entries or
            ' make a draft.
            If Not sr.RegenerateEntries AndAlso Not sr.DeleteEntries AndAlso Not sr.MakeDraft AndAlso GetStoredEntriesList.Count = 0 AndAlso (Not Me.StoredInDb OrElse Me.IsDraftOrDeleted) Then
                sr.RegenerateEntries = True
            End If

            'О СИСТЕМНЫХ ПРОВОДКАХ
            'проверяем есть ли дата перерасчёта раньше даты проводок , если да то не будем регенерировать проводки
            If sr.StoreMode = StoreMode.WithRegenerateSystemEntriesOrDeleteEntries AndAlso sr.RegenerateEntries AndAlso GetStoredEntriesList.Count > 0 AndAlso Me.StoredInDb AndAlso Not Me.IsDraftOrDeleted AndAlso Not sr.MakeDraft Then
                ' The GetLastEntriesDate overload depends on which keys the row has: any analytic
                ' code uses the full key; PartID -1 uses account and currency; otherwise account,
                ' partner and currency. For example, PartID 15 with blank analytics takes the
                ' account, partner and currency form.
                For Each revalRow As RevaluationSpecificationRow In RevaluationList
                    Dim lastEntriesDate As DateTime
                    If Not String.IsNullOrWhiteSpace(revalRow.Analytic1Code) OrElse Not String.IsNullOrWhiteSpace(revalRow.Analytic2Code) Then
                        lastEntriesDate = BOS.CS.GetLastEntriesDate(revalRow.SyntAcc, revalRow.PartID, revalRow.Analytic1Code, revalRow.Analytic2Code, revalRow.CurrCode, Me.ISN, "R")
                    Else
                        If revalRow.PartID = -1 Then
                            lastEntriesDate = BOS.CS.GetLastEntriesDate(revalRow.SyntAcc, revalRow.CurrCode, Me.ISN, "R")
                        Else
                            lastEntriesDate = BOS.CS.GetLastEntriesDate(revalRow.SyntAcc, revalRow.PartID, revalRow.CurrCode, Me.ISN, "R")
                        End If

                    End If
                    ' The first row with entries on or after DocDate stops regeneration for the
                    ' whole document; the existing entries only get the current number and
                    ' comment.
                    If lastEntriesDate >= Me.DocDate Then
                        needRegenerateEntries = False
                        BOS.CS.UpdateEntriesDocNumField(Me.ISN, DocNum)
                        BOS.CS.UpdateEntriesCommentField(Me.ISN, Comment, -1)
                        Exit For
                    End If

                Next
            End If
        End If

        ' Because of AndAlso, ValidateOnRegenerateSystemEntries runs only when regeneration was
        ' requested or forced above.
        If sr.RegenerateEntries AndAlso ValidateOnRegenerateSystemEntries(sr) Then
            If needRegenerateEntries Then
                ' GenerateSystemEntries throws when no row has a nonzero amount, so
                ' SetNewEntryList below is reached only when at least one entry exists.
                Dim total As List(Of EntriesRow) = GenerateSystemEntries()

                SetNewEntryList()

                For Each ent As EntriesRow In total
                    AddNewEntry(ent)
                Next
                ' A draft keeps the generated entries but reports a zero Summ.
                If sr.MakeDraft Then
                    Me.Summ = 0
                End If
            End If
        ElseIf Not BOS.ConvertMode AndAlso Not BOS.UpgradeMode Then
            If sr.DeleteEntries Then
                Summ = 0
            Else
                Summ = CalcEntriesListSumm()
            End If
        End If

        ' When ProcessStoreMode returns True, Store ends here and neither the row inserts nor the
        ' base Store run.
        If ProcessStoreMode(sr) Then Exit Sub

        ' Rows are inserted only for a document not yet stored; for a stored document this method
        ' does not rewrite the list.
        If Not StoredInDb AndAlso (RevaluationList.Count <> 0) Then
            ' The row number starts at 1 and rises by one per row, and it is written back into the
            ' row so that Load's ORDER BY fTRANS restores the same order.
            Dim trans As Int16 = 1
            For Each revRow As RevaluationSpecificationRow In RevaluationList

                Using cmd As New SqlClient.SqlCommand
                    cmd.Connection = BOS.Connection

                    With cmd
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "asp_addGroupRevaluationList"

                        With .Parameters
                            .Add("@ISN", SqlDbType.UniqueIdentifier).Value = Me.ISN
                            .Add("@CurrCode", SqlDbType.NChar, 3).Value = revRow.CurrCode
                            .Add("@Acc", SqlDbType.NVarChar, 12).Value = revRow.SyntAcc
                            ' A row with a partner code but no resolved id looks the id up by
                            ' code.
                            If Not String.IsNullOrWhiteSpace(revRow.PartCode) AndAlso revRow.PartID = -1 Then
                                revRow.PartID = modDocs.GetPartnerIDFromPartnerCode(Me.BOS, revRow.PartCode, Nothing)
                                ' Only in convert mode, a code that is still not found creates a
                                ' new partner, and its id is used.
                                If BOS.ConvertMode AndAlso revRow.PartID = -1 Then revRow.PartID = modDocs.GetNewPartnerDocument(Me.BOS, revRow.PartCode, String.Empty, Nothing)
                            End If
                            .Add("@PartID", SqlDbType.Int).Value = revRow.PartID
                            .Add("@Analytic1", SqlDbType.NVarChar, 12).Value = revRow.Analytic1Code
                            .Add("@Analytic2", SqlDbType.NVarChar, 12).Value = revRow.Analytic2Code
                            .Add("@Summ", SqlDbType.Money).Value = revRow.Summa
                            revRow.Trans = trans
                            .Add("@Trans", SqlDbType.SmallInt).Value = revRow.Trans
                            cmd.ExecuteNonQuery()
                        End With
                    End With
                End Using
                trans += 1
            Next
        End If

        MyBase.Store(sr)
    End Sub

    ''' <summary>
    ''' Adds SummNCC over the stored entries; with no entries the result is 0.
    ''' </summary>
    Private Function CalcEntriesListSumm() As Decimal
        CalcEntriesListSumm = 0
        For Each ent As EntriesRow In GetStoredEntriesList()
            CalcEntriesListSumm += ent.SummNCC
        Next
    End Function

    ''' <summary>
    ''' A non-full delete leaves the rows in GROUPREVALUATIONLIST; only a full delete removes them
    ''' before the base delete.
    ''' </summary>
    Public Overrides Sub Delete(Optional isFullDelete As Boolean = False)
        If isFullDelete Then
            DeleteGroupRevaluationList()
        End If
        MyBase.Delete(isFullDelete)
    End Sub

    ''' <summary>
    ''' The copy is built with Guid.Empty, so nothing is loaded. It copies the date, settings and
    ''' comment but not the document number.
    ''' </summary>
    Friend Overrides Function Clone() As Document
        Dim newDoc As New SyntAccPartGroupRevaluation(BOS)
        With newDoc
            .DocDate = DocDate
            .IncomeSyntAcc = IncomeSyntAcc
            .ExpenseSyntAcc = ExpenseSyntAcc
            .IncAccPartnerCode = IncAccPartnerCode
            .IncAccAnalyticGroup1 = IncAccAnalyticGroup1
            .IncAccAnalyticGroup2 = IncAccAnalyticGroup2
            .ExpAccPartnerCode = ExpAccPartnerCode
            .ExpAccAnalyticGroup1 = ExpAccAnalyticGroup1
            .ExpAccAnalyticGroup2 = ExpAccAnalyticGroup2
            .RoundDegree = RoundDegree
            .PrevDayRate = PrevDayRate
            .Comment = Comment

            Dim newRow As RevaluationSpecificationRow
            For Each revalRow As RevaluationSpecificationRow In RevaluationList
                ' Each row is cloned into a new row owned by newDoc, so its validators reach
                ' newDoc's BOS.
                newRow = New RevaluationSpecificationRow(newDoc)
                revalRow.Clone(newRow)
                .RevaluationList.Add(newRow)
            Next

            ' Entries are copied only when the parameter allows it, the entries were edited by
            ' hand and some exist; otherwise the copy has no entries until it is stored.
            If BOS.Params.CopyDocumentEntries AndAlso EntryState = EntryStates.ManualEdited AndAlso GetStoredEntriesList.Count > 0 Then
                For Each ent As EntriesRow In GetStoredEntriesList
                    .AddNewEntry(ent.Clone(newDoc))
                Next
            End If
        End With
        Return newDoc
    End Function

    ''' <summary>
    ''' For each row, the revaluation difference comes from CalcRevaluateSum, is rounded to
    ''' RoundDegree and stored in Summa; every nonzero amount becomes one "R" entry, and Summ keeps
    ''' the signed total.
    ''' </summary>
    Public Overrides Function GenerateSystemEntries() As List(Of EntriesRow)
        Dim entries As New List(Of EntriesRow)
        Dim revalSumm As Decimal = 0
        ' Summ is reset before the loop adds to it.
        Summ = revalSumm
        ' Reloads the accounts cache if needed, so the GetAccountByCode flag checks below see
        ' current accounts.
        BOS.Cache.Accounts.ReloadIfNecessary()

        For Each revalRow As RevaluationSpecificationRow In RevaluationList
            With revalRow
                ' Rounding happens before the sign test, so with RoundDegree 2 a difference such
                ' as 0.004 becomes 0 and makes no entry.
                revalSumm = DecimalExtension.RoundAs(BOS.CS.CalcRevaluateSum(.SyntAcc, .PartID, .CurrCode, DocDate, PrevDayRate, ISN, .PartCode, .Analytic1Code, .Analytic2Code), RoundDegree)
            End With
            revalRow.Summa = revalSumm

            ' A zero row makes no entry but still has its Summa set to 0.
            If revalSumm <> 0 Then
                Dim incPartCode As String = String.Empty
                Dim incAnalytic1 As String = String.Empty
                Dim incAnalytic2 As String = String.Empty
                Dim expPartCode As String = String.Empty
                Dim expAnalytic1 As String = String.Empty
                Dim expAnalytic2 As String = String.Empty

                ' A positive amount debits the revalued account and credits the income account in
                ' national currency; for example, +150.00 gives SummNCC 150 and SummCurr 0.
                If revalSumm > 0 Then
                    If String.IsNullOrWhiteSpace(IncomeSyntAcc) Then
                        IncomeSyntAcc = BOS.Params.IncomeAccount
                    End If
                    ' The income side gets partner or analytic codes only when analytics are
                    ' configured and the account is found in the cache.
                    If ParamAnalyticsCount <> 0 AndAlso Not String.IsNullOrWhiteSpace(IncomeSyntAcc) Then
                        Dim incAcc As AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(IncomeSyntAcc, False)
                        If incAcc IsNot Nothing Then
                            If incAcc.Ident Then
                                incPartCode = IncAccPartnerCode
                            End If
                            If incAcc.Analytic1 Then
                                incAnalytic1 = IncAccAnalyticGroup1
                            End If
                            If incAcc.Analytic2 Then
                                incAnalytic2 = IncAccAnalyticGroup2
                            End If
                        End If
                    End If
                    ' The debit partner code is empty when PartID is -1, even if PartCode has
                    ' text. Op "R" is the same code Store passes to GetLastEntriesDate.
                    entries.Add(New EntriesRow(Me) With {
                        .SyntAccountCodeDb = revalRow.SyntAcc,
                        .PartCodeDb = If(revalRow.PartID = -1, String.Empty, revalRow.PartCode),
                        .CurrCodeDb = revalRow.CurrCode,
                        .Analytic1CodeDb = revalRow.Analytic1Code,
                        .Analytic2CodeDb = revalRow.Analytic2Code,
                        .SyntAccountCodeCr = IncomeSyntAcc,
                        .PartCodeCr = incPartCode,
                        .Analytic1CodeCr = incAnalytic1,
                        .Analytic2CodeCr = incAnalytic2,
                        .CurrCodeCr = BOS.NCC,
                        .SummNCC = Math.Abs(revalSumm),
                        .SummCurr = 0,
                        .Comment = Comment,
                        .Op = "R",
                        .IsSystemGenerated = True})
                Else
                    ' A negative amount debits the expense account and credits the revalued
                    ' account; Math.Abs makes -80.00 an entry of 80.
                    If String.IsNullOrWhiteSpace(ExpenseSyntAcc) Then
                        ExpenseSyntAcc = BOS.Params.ExpensesAccount
                    End If
                    If ParamAnalyticsCount <> 0 AndAlso Not String.IsNullOrWhiteSpace(ExpenseSyntAcc) Then
                        Dim expAcc As AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(ExpenseSyntAcc, False)
                        If expAcc IsNot Nothing Then
                            If expAcc.Ident Then
                                expPartCode = ExpAccPartnerCode
                            End If
                            If expAcc.Analytic1 Then
                                expAnalytic1 = ExpAccAnalyticGroup1
                            End If
                            If expAcc.Analytic2 Then
                                expAnalytic2 = ExpAccAnalyticGroup2
                            End If
                        End If
                    End If
                    ' The expense account takes the debit side in national currency, and the
                    ' revalued row's account, partner, analytics and currency take the credit
                    ' side.
                    entries.Add(New EntriesRow(Me) With {
                        .SyntAccountCodeDb = ExpenseSyntAcc,
                        .PartCodeDb = expPartCode,
                        .Analytic1CodeDb = expAnalytic1,
                        .Analytic2CodeDb = expAnalytic2,
                        .CurrCodeDb = BOS.NCC,
                        .SyntAccountCodeCr = revalRow.SyntAcc,
                        .PartCodeCr = If(revalRow.PartID = -1, String.Empty, revalRow.PartCode),
                        .CurrCodeCr = revalRow.CurrCode,
                        .Analytic1CodeCr = revalRow.Analytic1Code,
                        .Analytic2CodeCr = revalRow.Analytic2Code,
                        .SummNCC = Math.Abs(revalSumm),
                        .SummCurr = 0,
                        .Comment = Comment,
                        .Op = "R",
                        .IsSystemGenerated = True})
                End If
            End If
            ' Summ adds the signed amount, so rows of +150 and -80 give a Summ of 70.
            Summ += revalSumm
        Next

        ' An empty list, or one where every amount rounds to zero, raises an error instead of
        ' returning no entries.
        If entries.Count = 0 Then
            Throw New ASException(Resources.Resources.NotRevAcc)
        End If
        Return entries
    End Function

    ''' <summary>
    ''' The exported rows carry currency, account, partner and analytic codes, but not Summa or
    ''' Trans.
    ''' </summary>
    Public Overrides Function PrepareToExport() As QuataVik.Core.Exchange.ExchangeBase()
        Dim exportDoc As New Exchange.SyntAccPartGroupRevaluation
        With exportDoc
            .DocumentDate = DocDate
            .DocumentNumber = DocNum
            .Specification = New List(Of Exchange.RevaluationSpecificationRow)
            For Each revalRow As RevaluationSpecificationRow In RevaluationList
                .Specification.Add(New Exchange.RevaluationSpecificationRow With {
                    .CurrencyCode = revalRow.CurrCode,
                    .SyntAcc = revalRow.SyntAcc,
                    .PartnerCode = revalRow.PartCode,
                    .Analytic1Code = revalRow.Analytic1Code,
                    .Analytic2Code = revalRow.Analytic2Code})
            Next
            .IncomeSyntAcc = IncomeSyntAcc
            .ExpenseSyntAcc = ExpenseSyntAcc
            .IncomePartnerCode = IncAccPartnerCode
            .IncomeAccAnalyticGroup1 = IncAccAnalyticGroup1
            .IncomeAccAnalyticGroup2 = IncAccAnalyticGroup2
            .ExpensePartnerCode = ExpAccPartnerCode
            .ExpenseAccAnalyticGroup1 = ExpAccAnalyticGroup1
            .ExpenseAccAnalyticGroup2 = ExpAccAnalyticGroup2
            .RoundDegree = RoundDegree
            .PrevDayRate = PrevDayRate
            .Comment = Comment
            .IsDraft = IsDraftOrDeleted
            .IsDeleted = IsDeleted
            .DocHasSystemEntries = StringExtension.Inlist(CShort(EntryState), 2, 3)
            ' Manual entries are exported alongside the header settings.
            .ManualEntriesList = GetManualEntriesList()
        End With
        Return New QuataVik.Core.Exchange.ExchangeBase() {exportDoc}
    End Function

    ''' <summary>
    ''' Deletes every row stored under this document's ISN; it is called only on a full delete.
    ''' </summary>
    Private Sub DeleteGroupRevaluationList()
        Using cmd As New SqlClient.SqlCommand
            cmd.Connection = BOS.Connection
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "asp_deleteGroupRevaluationList"
            With cmd
                .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
                .ExecuteNonQuery()
            End With
        End Using
    End Sub

#End Region

#Region "RevaluateSpecificationRow"
    ''' <summary>
    ''' One line to revalue. PartID -1 means no partner id is resolved. Summa is filled by
    ''' GenerateSystemEntries, and the Name fields come from Load's joins.
    ''' </summary>
    Public Class RevaluationSpecificationRow
        Inherits DocumentGridRow

        Public Property CurrCode As String = String.Empty
        Public Property SyntAcc As String = String.Empty
        Public Property PartCode As String = String.Empty
        ''' <summary>
        ''' -1 is the no-partner value that Store, GenerateSystemEntries and the GetLastEntriesDate
        ''' choice all test for.
        ''' </summary>
        Public Property PartID As Integer = -1
        Public Property Analytic1Code As String = String.Empty
        Public Property Analytic2Code As String = String.Empty
        Public Property Summa As Decimal
        Public Property Trans As Short
        Public Property PartName As String = String.Empty
        Public Property Analytic1Name As String = String.Empty
        Public Property Analytic2Name As String = String.Empty

        Public Sub New(po As PersistableObject)
            MyBase.New(po)
        End Sub

        ''' <summary>
        ''' The empty check runs first; the leaf-account check is skipped when that check already
        ''' set a critical error or the account is blank.
        ''' </summary>
        Private Shared Sub ValidateSyntAcc(row As RevaluationSpecificationRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            PropertyValidators.EmptyStringValidate(row.SyntAcc, info, QuataVik.Core.Resources.Account)
            If info.ErrorType = DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical OrElse
                String.IsNullOrWhiteSpace(row.SyntAcc) Then Exit Sub

            PropertyValidator.ValidateLeafAccount(DirectCast(row.PO.BOSBase, BusinessObjectsServer), row.SyntAcc, info, True)

        End Sub

        ''' <summary>
        ''' The partner is optional: a blank code passes, and only a filled code is checked.
        ''' </summary>
        Private Shared Sub ValidatePartnerCode(row As RevaluationSpecificationRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            If String.IsNullOrWhiteSpace(row.PartCode) Then Return
            PropertyValidator.ValidatePartner(DirectCast(row.PO.BOSBase, BusinessObjectsServer), row.PartCode, info, True)
        End Sub

        ''' <summary>
        ''' The currency must be filled and must exist in the currency cache; an unknown code sets a
        ''' critical error that names the code.
        ''' </summary>
        Private Shared Sub ValidateCurrCode(row As RevaluationSpecificationRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            PropertyValidators.EmptyStringValidate(row.CurrCode, info, QuataVik.Core.Resources.Currency)
            If info.ErrorType = DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical Then Exit Sub

            Dim cur As Core.Directories.CurrencyRow = DirectCast(row.PO.BOSBase, BusinessObjectsServer).Cache.Currencies.GetCurrencyByCode(row.CurrCode, True)
            If cur Is Nothing Then
                info.ErrorType = DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical
                info.ErrorText = String.Format(QuataVik.Core.Resources.ValidateEntriesRowInvalidCurrCode, row.CurrCode)
            End If
        End Sub

        ''' <summary>
        ''' Registers the three validators once per type under their property names; Store reaches
        ''' them through DocumentGridRow.ValidateList.
        ''' </summary>
        Shared Sub New()

            QuataVik.Core.DocumentGridRow.RegisterPropertyValidators(GetType(RevaluationSpecificationRow),
                                                                    False,
                                                                    New Dictionary(Of String, Action(Of QuataVik.Core.DocumentGridRow, DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)) From {
            {NameOf(SyntAcc), AddressOf ValidateSyntAcc},
            {NameOf(PartCode), AddressOf ValidatePartnerCode},
            {NameOf(CurrCode), AddressOf ValidateCurrCode}
            })
        End Sub
    End Class
#End Region
End Class
