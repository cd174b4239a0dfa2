' Builds report rows in two ways. A journal provider runs the ordinary transactions journal once
' per listed database, resolves partner codes to that database's own partner IDs, and merges every
' returned row into itself. A check provider compares analytic balances summed from MTHI postings
' with synthetic account balances. In its plain mode it reports each account's balances and
' variance as of a date. In its check mode it combines a nested plain-mode run with day-by-day
' turnovers to find the first date in a period where the variance exceeds a precision.
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core

Namespace Reports

    ''' <summary>
    ''' Runs the inherited journal logic against each database in a supplied list instead of a
    ''' single connection. The filter properties set on this instance are copied into a fresh inner
    ''' provider for each database.
    ''' </summary>
    Public Class TransactionsJournalByDatabasesDataProvider
        Inherits TransactionsJournalDataProvider

        ''' <summary>
        ''' Kept so that each inner provider is built with the same two flags that were passed to
        ''' the base constructor.
        ''' </summary>
        Private _byPartner As Boolean
        Private _draftEntries As Boolean
        Private _databasesList As List(Of QuataVik.Core.Directories.DatabasesRow) = Nothing

        ''' <summary>
        ''' Partner filters are held as codes rather than IDs because GetPartnersIDs resolves them
        ''' separately against each target database.
        ''' </summary>
        Public Property PartnerDbCode As String = String.Empty
        Public Property PartnerCrCode As String = String.Empty

        Public Sub New(ByVal bos As BusinessObjectsServer, ByVal listOfDatabases As List(Of QuataVik.Core.Directories.DatabasesRow), Optional byPartner As Boolean = False, Optional draftEntries As Boolean = False)
            MyBase.New(bos, byPartner, draftEntries)
            _byPartner = byPartner
            _draftEntries = draftEntries
            _databasesList = listOfDatabases
        End Sub

        ''' <summary>
        ''' Returns False here; the rows of this provider come from the FillData override, which
        ''' executes other providers.
        ''' </summary>
        Public Overrides ReadOnly Property IsSSQLBased() As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Databases are processed in list order, so merged rows are grouped by database in that
        ''' order, and an empty list yields no rows. The callback and ts arguments are not used.
        ''' </summary>
        Protected Overrides Sub FillData(ByVal callback As RowProcessedCallback, ByRef ts As Byte())
            For Each databaseItem In _databasesList
                ' Each database gets its own server object. The Finally block logs it out even
                ' when partner lookup or the inner query throws, though such an exception still
                ' ends the whole loop.
                Dim bos = New BusinessObjectsServer(databaseItem.ServerName)
                Try
                    bos.ConnectionManager.DbName = databaseItem.Name

                    ' A value of -1 means no partner filter on that side unless GetPartnersIDs
                    ' replaces it. createProvider starts True and is only ever cleared, never set
                    ' back.
                    Dim resultPartDbId As Integer = -1
                    Dim resultPartCrId As Integer = -1
                    Dim createProvider = True
                    GetPartnersIDs(bos, resultPartDbId, resultPartCrId, createProvider)

                    If createProvider Then
                        ' Copies every filter from this instance except the partner codes. The
                        ' partner filter is passed instead as the IDs resolved for this database.
                        Dim provider As New TransactionsJournalDataProvider(bos, _byPartner, _draftEntries) With {.DateBegin = Me.DateBegin,
                                                                                                                  .DateEnd = Me.DateEnd,
                                                                                                                  .PartnerGroupDb = Me.PartnerGroupDb,
                                                                                                                  .PartnerGroupCr = Me.PartnerGroupCr,
                                                                                                                  .PartnerGroupSign = Me.PartnerGroupSign,
                                                                                                                  .ShowPartners = Me.ShowPartners,
                                                                                                                  .ShowAnalytics1 = Me.ShowAnalytics1,
                                                                                                                  .Analytic1CodeDb = Me.Analytic1CodeDb,
                                                                                                                  .Analytic1CodeCr = Me.Analytic1CodeCr,
                                                                                                                  .Analytic1CodeSign = Me.Analytic1CodeSign,
                                                                                                                  .ShowAnalytics2 = Me.ShowAnalytics2,
                                                                                                                  .Analytic2CodeDb = Me.Analytic2CodeDb,
                                                                                                                  .Analytic2CodeCr = Me.Analytic2CodeCr,
                                                                                                                  .Analytic2CodeSign = Me.Analytic2CodeSign,
                                                                                                                  .AccountCodeDb = Me.AccountCodeDb,
                                                                                                                  .AccountCodeCr = Me.AccountCodeCr,
                                                                                                                  .AccountCodeSign = Me.AccountCodeSign,
                                                                                                                  .PartnerDbID = resultPartDbId,
                                                                                                                  .PartnerCrID = resultPartCrId,
                                                                                                                  .PartnerCodeSign = Me.PartnerCodeSign,
                                                                                                                  .CurrCodeDb = Me.CurrCodeDb,
                                                                                                                  .CurrCodeCr = Me.CurrCodeCr,
                                                                                                                  .CurrCodeSign = Me.CurrCodeSign,
                                                                                                                  .DocType = Me.DocType,
                                                                                                                  .DocState = Me.DocState}
                        ' Each inner row is added to this provider as it comes, so the result is
                        ' the concatenation of all per-database results.
                        provider.Execute() _
                            .ForEach(Sub(row) Me.AddRow(row))
                    End If

                Finally
                    bos.Logout()
                End Try
            Next
        End Sub

        ''' <summary>
        ''' Sets the outputs by case. Only one code given: if it is unknown here, the database is
        ''' skipped, otherwise that side's ID is set. Both codes given: the outcome depends on
        ''' PartnerCodeSign. No codes given: both IDs stay -1 and the provider is still created.
        ''' </summary>
        Private Sub GetPartnersIDs(ByVal databaseBOS As BusinessObjectsServer, ByRef resultPartDbId As Integer, ByRef resultPartCrId As Integer, ByRef createProvider As Boolean)
            Dim hasValuePartnerDbCode = Not String.IsNullOrWhiteSpace(Me.PartnerDbCode)
            Dim hasValuePartnerCrCode = Not String.IsNullOrWhiteSpace(Me.PartnerCrCode)
            Dim partCrId = GetPartID(databaseBOS, hasValuePartnerCrCode, Me.PartnerCrCode)
            Dim partDbId = GetPartID(databaseBOS, hasValuePartnerDbCode, Me.PartnerDbCode)

            ' When only the debit code is given and it does not exist in this database, no entry
            ' could match, so this database contributes nothing.
            If hasValuePartnerDbCode AndAlso Not hasValuePartnerCrCode Then
                If partDbId = -1 Then
                    createProvider = False
                Else
                    resultPartDbId = partDbId
                End If
            End If

            ' This mirrors the debit-only case for a credit code given alone.
            If hasValuePartnerCrCode AndAlso Not hasValuePartnerDbCode Then
                If partCrId = -1 Then
                    createProvider = False
                Else
                    resultPartCrId = partCrId
                End If
            End If

            'check For empty partCrId and partDbId When PartnerCodeSign Is True
            'in case When check box ""PartnerCodeSign"" is true And no one partners are exists
            'in the target database, then process Is canceled
            If PartnerCodeSign Then
                ' With PartnerCodeSign set, both partners must exist. For example, debit found as
                ' 12 and credit returning -1 skips the database.
                If hasValuePartnerCrCode AndAlso hasValuePartnerDbCode Then
                    If partCrId = -1 OrElse partDbId = -1 Then
                        createProvider = False
                    ElseIf partCrId <> -1 AndAlso partDbId <> -1 Then
                        resultPartCrId = partCrId
                        resultPartDbId = partDbId
                    End If
                End If

                ' The one-code cases were already settled above, so returning here only avoids the
                ' PartnerCodeSign-false rules below.
                Return
            End If

            'check For empty partCrId and partDbId When PartnerCodeSign Is False
            'in case When check box ""PartnerCodeSign"" Is False And no one partners are exists
            'in the target database, then process Is canceled
            If hasValuePartnerCrCode AndAlso hasValuePartnerDbCode Then
                ' Without PartnerCodeSign, the database is skipped only when neither partner
                ' exists. If one is found, the missing side is passed on as -1, for example debit
                ' 12 and credit -1.
                If partCrId = -1 AndAlso partDbId = -1 Then
                    createProvider = False
                ElseIf partCrId <> -1 OrElse partDbId <> -1 Then
                    resultPartCrId = partCrId
                    resultPartDbId = partDbId
                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns the partner's PartID from this database's cache, or -1 when the code is blank or
        ''' no partner has that code.
        ''' </summary>
        Private Function GetPartID(ByVal databaseBOS As BusinessObjectsServer, ByVal hasValuePartnerCode As Boolean, ByVal partnerCode As String) As Integer
            If hasValuePartnerCode Then
                Dim partner = databaseBOS.Cache.Partners.GetPartnerByCode(partnerCode, True)
                If partner IsNot Nothing Then
                    Return partner.PartID
                End If
            End If
            Return -1
        End Function

        ''' <summary>
        ''' This empty override does not call MyBase, so the base class's after-fill step is not
        ''' applied to the merged rows.
        ''' </summary>
        Protected Overrides Sub AfterFillRows(ByVal callback As RowProcessedCallback)
        End Sub
    End Class

    ''' <summary>
    ''' Compares analytic and synthetic balances for MT accounts. The mode is chosen by
    ''' CheckByAnalyse at construction. MakeSQLCommand, BeforeFillRows, ProcessDataReaderRow and
    ''' AfterFillRows all branch on that mode.
    ''' </summary>
    Public Class MTAnalyticSyntheticCheckDataProvider
        Inherits DataProviderBase(Of MTAnalyticSyntheticCheckRow, BusinessObjectsServer)
        Public Property AsOfDate As Date
        Public Property MTAccountCode As String
        Public Property DateBegin As Date
        Public Property DateEnd As Date
        Public Property Precision As Decimal
        ''' <summary>
        ''' Column ordinals are looked up once in BeforeFillRows and then reused for every reader
        ''' row.
        ''' </summary>
        Private fDateOrdinal, fAccOrdinal, fAccTypeOrdinal, fCaptionOrdinal, fSumOffSummaOrdinal As Integer
        ''' <summary>
        ''' Set by MakeSQLCommand when a single leaf account is requested. That query returns no
        ''' caption or type columns, so the cached values below are used instead.
        ''' </summary>
        Private ByOneAccountAndAlsoLeaf As Boolean
        ' Used Only if defined By OneAccountAndAlsoLeaf
        Private mMTAccountCaption As String
        Private mMTAccountType As String
        Private mCheckByAnalyse As Boolean

        Friend Sub New(ByVal BOS As BusinessObjectsServer, ByVal CheckByAnalyse As Boolean)
            MyBase.New(BOS)
            MTAccountCode = ""
            LockMode = LockReplacmentMode.ReadCommitted
            mCheckByAnalyse = CheckByAnalyse
        End Sub

        ''' <summary>
        ''' Check mode queries a single date. Plain mode queries a signed MTHI sum per account, with
        ''' the account set chosen by MTAccountCode.
        ''' </summary>
        Protected Overrides Function MakeSQLCommand() As System.Data.SqlClient.SqlCommand
            Dim ColumnsList = " MTHI.fACC "
            Dim WhereClause = ""
            Dim JoinClause = ""
            ByOneAccountAndAlsoLeaf = False
            Dim Cmd As New System.Data.SqlClient.SqlCommand()
            With Cmd
                .Connection = BOS.Connection
                If mCheckByAnalyse Then
                    ' Takes the earliest posting date for the account on or before DateEnd, with
                    ' no lower bound. DateBegin is only applied later, in AfterFillRows.
                    .CommandText = " SELECT TOP(1) fDATE " & _
                                   " FROM MTHI WITH(#Lock#) " & _
                                   " WHERE fDATE <= @Date " & _
                                   "   AND fACC = @Acc " & _
                                   " ORDER BY fDATE "
                    .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = DateEnd
                    .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = MTAccountCode
                Else
                    ' A blank account code means every account in MTHI is included, with caption
                    ' and type joined from the chart of accounts.
                    If String.IsNullOrWhiteSpace(MTAccountCode) Then
                        ColumnsList += ", COA.fCAPTION, COA.fTYPE "
                        JoinClause = "   LEFT OUTER JOIN CHARTOFACC AS COA WITH(#Lock#) " & _
                                     "                ON (MTHI.fACC = COA.fACC) "
                    Else
                        Dim accountPath = ""
                        Dim account As AccountsCacheRow = Me.BOS.Cache.Accounts.GetAccountByCode(MTAccountCode, True)
                        If account Is Nothing Then
                            ' An unknown account code stops the query with an error instead of
                            ' returning empty results.
                            Throw (New ASException(String.Format(Resources.Resources.AccNotExist, MTAccountCode)))
                        End If
                        If account IsNot Nothing Then
                            ' A leaf account is filtered directly by code. Its caption and type
                            ' are taken from the cache, so no join is needed.
                            If account.Leaf Then
                                mMTAccountCaption = account.Caption
                                mMTAccountType = account.Type
                                ByOneAccountAndAlsoLeaf = True
                                WhereClause = " AND MTHI.fACC = @Acc "
                                .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = MTAccountCode
                            Else
                                ' A non-leaf account is expanded to the leaf accounts below it by
                                ' path prefix. For example, path "A!B" becomes the pattern
                                ' "A!B!%", which is why the parameter length is the path length
                                ' plus 2.
                                accountPath = account.Path.Trim()
                                ColumnsList += ", COA.fCAPTION, COA.fTYPE "
                                JoinClause = "   LEFT OUTER JOIN CHARTOFACC AS COA WITH(#Lock#) " & _
                                             "                ON (MTHI.fACC = COA.fACC) "
                                WhereClause = " AND COA.fLEAF = 1" & _
                                              " AND COA.fPATH like @AccPath "
                                .Parameters.Add("@AccPath", SqlDbType.NVarChar, accountPath.Length + 2).Value = accountPath & "!%"
                            End If
                        End If
                    End If
                    .CommandTimeout = BOS.ReportQueryTimeout
                    ' Postings with fDBCR 0 count negative and all others positive. For example,
                    ' 500 with fDBCR 1 and 200 with fDBCR 0 give 300.
                    .CommandText = " SELECT " & ColumnsList & ", SUM(MTHI.fCOSTSUMM * (CASE MTHI.fDBCR WHEN 0 then -1 ELSE 1 END)) AS SumOffSUM " & _
                               " FROM MTHI WITH(#Lock#) " & JoinClause & _
                               " WHERE fDATE <= @Date " & WhereClause & _
                               " GROUP BY " & ColumnsList & _
                               " ORDER BY MTHI.fACC "
                    ' In this mode @Date is AsOfDate; the check-mode query uses DateEnd instead.
                    .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = AsOfDate
                End If
            End With
            Return Cmd
        End Function

        ''' <summary>
        ''' Must run after MakeSQLCommand, because the set of columns to look up depends on the
        ''' ByOneAccountAndAlsoLeaf value it sets.
        ''' </summary>
        Protected Overrides Sub BeforeFillRows(ByVal Reader As System.Data.SqlClient.SqlDataReader)
            With Reader
                If mCheckByAnalyse Then
                    fDateOrdinal = .GetOrdinal("fDATE")
                Else
                    fAccOrdinal = .GetOrdinal("fACC")
                    If Not ByOneAccountAndAlsoLeaf Then
                        fAccTypeOrdinal = .GetOrdinal("fTYPE")
                        fCaptionOrdinal = .GetOrdinal("fCAPTION")
                    End If
                    fSumOffSummaOrdinal = .GetOrdinal("SumOffSUM")
                End If
            End With
        End Sub

        Protected Overrides Sub ProcessDataReaderRow(ByVal Reader As System.Data.SqlClient.SqlDataReader)
            Dim row As New MTAnalyticSyntheticCheckRow
            With row
                If mCheckByAnalyse Then
                    .Date = Reader.GetDateTime(fDateOrdinal)
                Else
                    .MTAccCode = Reader.GetString(fAccOrdinal)
                    If ByOneAccountAndAlsoLeaf Then
                        .MTAccCaption = mMTAccountCaption
                        .MTAccType = mMTAccountType
                    Else
                        ' fTYPE is null when the outer join found no chart row for the account.
                        ' Caption and type then keep the row's default values.
                        If Not Reader.IsDBNull(fAccTypeOrdinal) Then
                            .MTAccCaption = Reader.GetString(fCaptionOrdinal)
                            .MTAccType = Reader.GetString(fAccTypeOrdinal)
                        End If
                    End If
                    .AnalyticSumm = Reader.GetDecimal(fSumOffSummaOrdinal)
                End If
            End With
            AddRow(row)
        End Sub

        ''' <summary>
        ''' Check mode searches for the first date from the adjusted start through DateEnd whose
        ''' variance exceeds Precision and stores it in the single row. Plain mode fills synthetic
        ''' sums and variances for every row.
        ''' </summary>
        Protected Overrides Sub AfterFillRows(ByVal callback As RowProcessedCallback)
            Dim dpVariance As Decimal
            Dim dpSynthetic As Decimal
            Dim row As MTAnalyticSyntheticCheckRow
            Dim firstRow As New MTAnalyticSyntheticCheckRow
            Dim firstEntriesDate As Date
            Dim newDateBegin As Date
            Dim account As AccountsCacheRow
            Dim readASC As MTAnalyticSyntheticCheckDataProvider
            Dim varianceFind As Boolean
            Dim syntheticSumm, rubksumm As Decimal

            If mCheckByAnalyse Then
                varianceFind = False
                account = BOS.Cache.Accounts.GetAccountByCode(MTAccountCode, True)
                ' Grid is empty
                If Rows.Count = 0 Then
                    newDateBegin = DateBegin
                    row = New MTAnalyticSyntheticCheckRow
                    With row
                        .MTAccCode = MTAccountCode
                        If account IsNot Nothing Then
                            .MTAccCaption = account.Caption
                            .MTAccType = account.Type
                        End If
                    End With
                    AddRow(row)
                Else
                    ' Reuses the single row returned by the query and starts the search at the
                    ' earliest posting date it holds.
                    row = Rows(0)
                    newDateBegin = row.Date
                    With row
                        .MTAccCode = MTAccountCode
                        If account IsNot Nothing Then
                            .MTAccCaption = account.Caption
                            .MTAccType = account.Type
                        End If
                    End With
                End If

                ' Moves the start earlier to the account's first entries date, unless that date
                ' equals CommonConstants.minOPDate.
                firstEntriesDate = BOS.CS.GetFirstEntriesDate(MTAccountCode, "", Guid.Empty, "")
                If firstEntriesDate < newDateBegin And firstEntriesDate <> CommonConstants.minOPDate Then
                    newDateBegin = firstEntriesDate
                End If

                ' Correct DateBegin
                If newDateBegin <= DateBegin Then
                    newDateBegin = DateBegin
                End If

                ' Read first row
                readASC = New MTAnalyticSyntheticCheckDataProvider(BOS, False)
                With readASC
                    .AsOfDate = newDateBegin
                    .MTAccountCode = MTAccountCode
                    .Execute()
                End With
                ' Check exist entry in beginning of interval
                If readASC.Rows.Count <> 0 Then
                    firstRow = readASC.Rows(0)
                    ' Compare with precision
                    If Math.Abs(firstRow.VarianceSumm) > Math.Abs(Precision) Then
                        varianceFind = True
                    Else
                        ' From the next day onward, each day's MT turnover and account turnover
                        ' are added to the running sums. The loop stops on the first day whose
                        ' variance exceeds Precision, leaving newDateBegin on that day.
                        newDateBegin = DateAdd("d", 1, newDateBegin)
                        While newDateBegin <= DateEnd
                            ' Variance correction
                            With firstRow
                                .AnalyticSumm += BOS.CS.GetMTTurnForDate(newDateBegin, MTAccountCode)
                                .SyntheticSumm += BOS.CS.GetAccTurnForDate(newDateBegin, MTAccountCode)
                                .VarianceSumm = .SyntheticSumm - .AnalyticSumm
                            End With
                            ' Compare with precision
                            If Math.Abs(firstRow.VarianceSumm) > Math.Abs(Precision) Then
                                varianceFind = True
                                Exit While
                            End If
                            newDateBegin = DateAdd("d", 1, newDateBegin)
                        End While
                    End If
                End If
                readASC = Nothing

                ' No variance was found. This also covers a nested run that returns no rows, and
                ' the exception cancels the report.
                If Not varianceFind Then
                    Throw New CancelDataPoviderException(String.Format(Resources.Resources.NotExistVarianceInPeriod, DateBegin.FormatDDMMYY, DateEnd.FormatDDMMYY), 64, False)
                Else
                    ' Rows(0) exists here, because either the query returned a row or one was
                    ' added above.
                    row = Rows(0)
                    row.Date = newDateBegin
                    row.AnalyticSumm = firstRow.AnalyticSumm
                    row.SyntheticSumm = firstRow.SyntheticSumm
                    row.VarianceSumm = firstRow.VarianceSumm
                End If
                Return
            Else
                ' A leaf account with no MTHI postings still gets a row with a zero analytic sum,
                ' so its synthetic balance is still reported.
                If ByOneAccountAndAlsoLeaf AndAlso Rows.Count = 0 Then
                    row = New MTAnalyticSyntheticCheckRow
                    row.MTAccCode = MTAccountCode
                    row.MTAccCaption = mMTAccountCaption
                    row.MTAccType = mMTAccountType
                    AddRow(row)
                End If

                ' syntheticSumm, as set by GetRemByAccount, is split by SplitRem according to the
                ' account type. For example, dpSynthetic 1000 and dpVariance 200 give a
                ' SyntheticSumm of 800, and with an AnalyticSumm of 750 the VarianceSumm is 50.
                For Each row In Rows
                    With row
                        BOS.CS.GetRemByAccount(.MTAccCode, "", AsOfDate, rubksumm, syntheticSumm)
                        BOS.CS.SplitRem(syntheticSumm, dpSynthetic, dpVariance, .MTAccType)
                        .SyntheticSumm = dpSynthetic - dpVariance
                        .VarianceSumm = .SyntheticSumm - .AnalyticSumm
                    End With
                Next
            End If
        End Sub

    End Class


    ''' <summary>
    ''' One result line. Check mode fills Date and the three sums for a single row, while plain mode
    ''' fills one row per account as of AsOfDate.
    ''' </summary>
    Public Class MTAnalyticSyntheticCheckRow
        Public Property [Date] As Date
        Public Property MTAccCode As String = ""
        Public Property MTAccCaption As String = ""
        Public Property MTAccType As String = "3"
        Public Property AnalyticSumm As Decimal = 0
        Public Property SyntheticSumm As Decimal = 0
        Public Property VarianceSumm As Decimal = 0
    End Class

End Namespace
