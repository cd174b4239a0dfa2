' Builds a parameterised SQL Server query that lists journal transactions as debit/credit pairs
' and turns each result row into a TransactionsJournalRow. The rows come from posted ENTRIES or
' from DRAFTENTRIES, depending on a constructor flag. The public properties are filter and display
' settings that are read while the command text is assembled. The constructor flags and the Show*
' flags decide which columns and joins the query gets, and also which columns the reader hooks
' look up later, so they must not change between building a command and reading its results.
' BeforeFillRows must run before ProcessDataReaderRow, because it fills the column ordinals that
' every per-row read uses.
Imports QuataVik.Core
Imports QuataVik.Core.Directories
Imports QuataVik.Accountant.BusinessObjects.Directories

Namespace Reports
    Public Class TransactionsJournalDataProvider
        Inherits UpdatableDataProviderBase(Of TransactionsJournalRow, BusinessObjectsServer)

        ''' <summary>
        ''' ByPartner turns on the partner joins, the partner-presence condition and the
        ''' partner-group filters. DraftEntries switches the source from posted ENTRIES to
        ''' DRAFTENTRIES. Both are stored only here, so they stay fixed for the life of the
        ''' provider.
        ''' </summary>
        Sub New(ByVal BOS As BusinessObjectsServer, Optional ByVal ByPartner As Boolean = False, Optional ByVal DraftEntries As Boolean = False)
            MyBase.New(BOS)
            ' The row schema gets the Partner extension columns twice: once bound to DBBody and
            ' once bound to CRBody. ProcessDataReaderRow later fills those two properties from the
            ' debit and credit partners' fBODY columns.
            Schema = New Core.MetaData.ExtendableRowSchema(GetType(TransactionsJournalRow))
            Schema.AddXMLColumns(BOS.MetaDataInfo.GetDocumentExtensionDefinition("Partner"), "DBBody", "DB")
            Schema.AddXMLColumns(BOS.MetaDataInfo.GetDocumentExtensionDefinition("Partner"), "CRBody", "CR")
            ' The report reads with ReadUnCommitted. The SQL built below carries a WITH(#Lock#)
            ' placeholder on each table rather than a concrete hint, and this class leaves the
            ' placeholder unreplaced.
            LockMode = Core.LockReplacmentMode.ReadUnCommitted
            mByPartner = ByPartner
            mDraftEntries = DraftEntries
        End Sub

        ''' <summary>
        ''' Inclusive range sent as smalldatetime parameters. Drafts are filtered on the document
        ''' date D.fDATE, while posted entries are filtered on the entry's own fDATE.
        ''' </summary>
        Public Property DateBegin As Date
        Public Property DateEnd As Date

        ''' <summary>
        ''' Group codes apply only when ByPartner is set and the partner ID for the same side is
        ''' zero or below. They match the group itself or any group whose path lies below it. With
        ''' both codes given and PartnerGroupSign False, the sides are ORed; in every other case
        ''' each given side must match on its own.
        ''' </summary>
        Public Property PartnerGroupDb As String = ""
        Public Property PartnerGroupCr As String = ""
        Public Property PartnerGroupSign As Boolean

        ''' <summary>
        ''' Codes are trimmed and looked up in the accounts cache, and an unknown code throws
        ''' ASException. With both codes given and AccountCodeSign False, a pair qualifies if either
        ''' side matches. With AccountCodeSign True, each given side must match.
        ''' </summary>
        Public Property AccountCodeDb As String = ""
        Public Property AccountCodeCr As String = ""
        Public Property AccountCodeSign As Boolean

        ''' <summary>
        ''' A value of zero or below means no partner filter for that side. Example: 5 and 7 with
        ''' PartnerCodeSign False give "debit partner 5 OR credit partner 7". The same values with
        ''' PartnerCodeSign True require both.
        ''' </summary>
        Public Property PartnerDbID As Int32
        Public Property PartnerCrID As Int32
        Public Property PartnerCodeSign As Boolean

        ''' <summary>
        ''' Analytic codes are looked up in the analytic group 1 cache, and an unknown code throws.
        ''' The Sign flag follows the same OR/AND rule as the account and partner filters.
        ''' </summary>
        Public Property Analytic1CodeDb As String = ""
        Public Property Analytic1CodeCr As String = ""
        Public Property Analytic1CodeSign As Boolean

        ''' <summary>
        ''' Same rules as the analytic 1 filters, checked against the analytic group 2 cache and its
        ''' joined aliases.
        ''' </summary>
        Public Property Analytic2CodeDb As String = ""
        Public Property Analytic2CodeCr As String = ""
        Public Property Analytic2CodeSign As Boolean

        ''' <summary>
        ''' Sent as three-character nchar values without trimming and compared with the debit and
        ''' credit currency columns. CurrCodeSign picks OR or AND exactly as the other Sign flags
        ''' do.
        ''' </summary>
        Public Property CurrCodeDb As String = ""
        Public Property CurrCodeCr As String = ""
        Public Property CurrCodeSign As Boolean

        ''' <summary>
        ''' List text handed to StringExtension.CreateListCondition to restrict D.fDOCTYPE. It
        ''' applies to both the draft and the posted query.
        ''' </summary>
        Public Property DocType As String = ""
        ''' <summary>
        ''' Only the draft query filters on it. The text "3" is sent as 99, and any other value must
        ''' convert to a Byte.
        ''' </summary>
        Public Property DocState As String = ""

        ''' <summary>
        ''' ShowPartners adds the partner name, group, code, tax code and body columns and their
        ''' joins even when ByPartner is off. The analytic flags add code and caption columns for
        ''' their group.
        ''' </summary>
        Public Property ShowPartners As Boolean
        Public Property ShowAnalytics1 As Boolean
        Public Property ShowAnalytics2 As Boolean

        Private mByPartner As Boolean
        Private mDraftEntries As Boolean

#Region "SQL"

        ''' <summary>
        ''' Full report: no key is passed, so the query ends with an ORDER BY.
        ''' </summary>
        Protected Overrides Function MakeSQLCommand() As SqlClient.SqlCommand
            Return InnerMakeUpdatedSQLCommand()
        End Function


        ''' <summary>
        ''' Refresh of a single document: the same query, limited to ENTRDb.fBASE = Key and left
        ''' unordered. Key must unbox to a Guid, or the CType inside throws.
        ''' </summary>
        Protected Overrides Function MakeUpdatedSQLCommand(ByVal Key As Object) As SqlClient.SqlCommand
            Return InnerMakeUpdatedSQLCommand(Key)
        End Function

        ''' <summary>
        ''' Both overrides funnel into this method, so the draft and posted branches must stay in
        ''' step with each other and with the reader hooks. Each branch appends SELECT columns, then
        ''' FROM and joins, then WHERE conditions. The shared tail appends the document type and
        ''' partner-group conditions and finally either the key filter or the ORDER BY.
        ''' </summary>
        Private Function InnerMakeUpdatedSQLCommand(Optional ByVal Key As Object = Nothing) As SqlClient.SqlCommand
            ' Reloading first means the account and analytic lookups below see current cache data.
            ' The partner group and user caches used later are not reloaded here.
            BOS.Cache.Accounts.ReloadIfNecessary()
            BOS.Cache.AnalyticGroup1.ReloadIfNecessary()
            BOS.Cache.AnalyticGroup2.ReloadIfNecessary()

            Dim AccountDb As AccountsCacheRow = Nothing
            Dim AccountCr As AccountsCacheRow = Nothing
            ' True only when both account codes are given and AccountCodeSign is False. In that
            ' case a single CHARTOFACC join with an OR condition is used. One entry pair can then
            ' match two chart rows, once through each side, so DISTINCT is added to collapse the
            ' duplicates.
            Dim SignAccountCode As Boolean = Not String.IsNullOrWhiteSpace(AccountCodeDb) AndAlso Not String.IsNullOrWhiteSpace(AccountCodeCr) AndAlso Not AccountCodeSign

            ' Both codes are resolved before the command is created, so an unknown code throws
            ' before any SQL is built. When SignAccountCode is True, this also guarantees that
            ' AccountDb and AccountCr are non-null for the path parameters below.
            If Not String.IsNullOrWhiteSpace(AccountCodeDb) Then
                AccountDb = BOS.Cache.Accounts.GetAccountByCode(AccountCodeDb.Trim, False)
                If AccountDb Is Nothing Then Throw New ASException(String.Format(Resources.Resources.AccNotExist, AccountCodeDb.Trim))
            End If
            If Not String.IsNullOrWhiteSpace(AccountCodeCr) Then
                AccountCr = BOS.Cache.Accounts.GetAccountByCode(AccountCodeCr.Trim, False)
                If AccountCr Is Nothing Then Throw New ASException(String.Format(Resources.Resources.AccNotExist, AccountCodeCr.Trim))
            End If

            Dim SQL As New SqlClient.SqlCommand
            With SQL
                ' Uses the connection supplied by BOS and the report-specific timeout instead of
                ' the command's default.
                .Connection = BOS.Connection()
                .CommandTimeout = BOS.ReportQueryTimeout

                ' Every later fragment is concatenated onto this prefix. The column list, FROM
                ' clause and WHERE clause all follow in one growing string.
                .CommandText = " SELECT " & If(SignAccountCode, " Distinct ", "")
                ' Draft branch. Each DRAFTENTRIES row carries both accounts and both partner IDs,
                ' and the document date, number, order number and state come from DOCUMENTS.
                If mDraftEntries Then
                    .CommandText = .CommandText &
                                         "  ENTRDb.fACCDB, ENTRDb.fACCCR, ENTRDb.fPARTDBID, ENTRDb.fPARTCRID " &
                                         ", ENTRDb.fTRANS, ENTRDb.fBASE, ENTRDb.fOP, ENTRDb.fCOMMENT " &
                                         ", ENTRDb.fCURRCODEDB, ENTRDb.fCURRCODECR " &
                                         ", ENTRDb.fSUMM, ENTRDb.fCURSUMM " &
                                         ", D.fDATE, D.fDOCNUM, D.fORDERNUM, D.fDOCTYPE, D.fDOCSTATE, D.fUSERID "

                    ' Each partner column is wrapped in IsNull(..., ''), so an entry without a
                    ' matching partner row still yields empty strings, which the GetString calls
                    ' in ProcessDataReaderRow can read.
                    If mByPartner OrElse ShowPartners Then
                        .CommandText = .CommandText &
                                             ", IsNull(PARTDb.fCAPTION, '')  AS fPARTNAMEDB " &
                                             ", IsNull(PARTDb.fTYPE, '')     AS fPARTGROUPDB " &
                                             ", IsNull(PARTDb.fPARTCODE, '') AS fPARTCODEDB " &
                                             ", IsNull(PARTDb.fTAXCODE, '') AS fTAXCODEDB " &
                                             ", IsNull(PARTDb.fBODY, '') AS fPARTBODYDB " &
                                             ", IsNull(PARTCr.fCAPTION, '')  AS fPARTNAMECR " &
                                             ", IsNull(PARTCr.fTYPE, '')     AS fPARTGROUPCR " &
                                             ", IsNull(PARTCr.fPARTCODE, '') AS fPARTCODECR " &
                                             ", IsNull(PARTCr.fTAXCODE, '') AS fTAXCODECR " &
                                             ", IsNull(PARTCr.fBODY, '') AS fPARTBODYCR "

                    End If

                    ' The aliases ANALYTIC1DB/CR and ANALYTIC2DB/CR named here are always joined
                    ' further down, whether or not these columns are requested.
                    If ShowAnalytics1 Then
                        .CommandText = .CommandText & ", ENTRDb.fANALYTIC1DB AS fANALYTIC1CODEDB , ENTRDb.fANALYTIC1CR AS fANALYTIC1CODECR " &
                                                    ", IsNull(ANALYTIC1DB.fCAPTION, '')  AS fANALYTIC1NAMEDB , IsNull(ANALYTIC1CR.fCAPTION, '')  AS fANALYTIC1NAMECR "
                    End If
                    If ShowAnalytics2 Then
                        .CommandText = .CommandText & ", ENTRDb.fANALYTIC2DB AS fANALYTIC2CODEDB , ENTRDb.fANALYTIC2CR AS fANALYTIC2CODECR " &
                                                      ", IsNull(ANALYTIC2DB.fCAPTION, '')  AS fANALYTIC2NAMEDB , IsNull(ANALYTIC2CR.fCAPTION, '')  AS fANALYTIC2NAMECR "
                    End If

                    ' The draft table is joined to itself on fBASE and fTRANS. ENTRCr supplies the
                    ' credit partner and credit analytics, while the accounts, currencies and sums
                    ' are read from ENTRDb. DOCUMENTS is an inner join, so an entry without a
                    ' document row is dropped.
                    .CommandText = .CommandText & " " &
                                         " FROM DRAFTENTRIES AS ENTRDb  WITH(#Lock#)" &
                                         "         INNER JOIN DRAFTENTRIES AS ENTRCr WITH(#Lock#)" &
                                         "                  ON (ENTRDb.fBASE = ENTRCr.fBASE AND ENTRDb.fTRANS = ENTRCr.fTRANS)" &
                                         "          INNER JOIN DOCUMENTS AS D WITH(#Lock#)" &
                                         "                  ON (ENTRDb.fBASE = D.fISN) "

                    ' The partner joins are LEFT OUTER joins, so they never remove entries. The
                    ' later conditions on PARTDb/PARTCr, however, exclude rows whose partner is
                    ' missing.
                    If mByPartner OrElse ShowPartners Then
                        .CommandText = .CommandText & " " &
                                             "   LEFT OUTER JOIN PARTNERS AS PARTDb WITH(#Lock#)" &
                                             "                  ON (ENTRDb.fPARTDBID = PARTDb.fPARTID)" &
                                             "     LEFT OUTER JOIN PARTNERS AS PARTCr WITH(#Lock#)" &
                                             "                  ON (ENTRCr.fPARTCRID = PARTCr.fPARTID) "
                        If mByPartner Then
                            If PartnerDbID <= 0 AndAlso Not String.IsNullOrWhiteSpace(PartnerGroupDb) Then
                                .CommandText = .CommandText &
                                                 "   LEFT OUTER JOIN PARTTYPE AS GRDb WITH(#Lock#)" &
                                                 "                 ON (GRDb.fCODE = PARTDb.fTYPE) "
                            End If
                            If PartnerCrID <= 0 AndAlso Not String.IsNullOrWhiteSpace(PartnerGroupCr) Then
                                .CommandText = .CommandText &
                                                 "   LEFT OUTER JOIN PARTTYPE AS GRCr WITH(#Lock#)" &
                                                 "                 ON (GRCr.fCODE = PARTCr.fTYPE) "
                            End If
                        End If

                    End If

                    ' These analytic joins are added unconditionally because both the analytic
                    ' columns and the analytic path filters refer to these aliases.
                    .CommandText = .CommandText & " " &
                                         "   LEFT OUTER JOIN ANALYTICGROUPS1 AS ANALYTIC1DB WITH(#Lock#)" &
                                         "                  ON (ENTRDb.fANALYTIC1DB = ANALYTIC1DB.fCODE)" &
                                         "     LEFT OUTER JOIN ANALYTICGROUPS1 AS ANALYTIC1CR WITH(#Lock#)" &
                                         "                  ON (ENTRCr.fANALYTIC1CR = ANALYTIC1CR.fCODE) "

                    .CommandText = .CommandText & " " &
                                         "   LEFT OUTER JOIN ANALYTICGROUPS2 AS ANALYTIC2DB WITH(#Lock#)" &
                                         "                  ON (ENTRDb.fANALYTIC2DB = ANALYTIC2DB.fCODE)" &
                                         "     LEFT OUTER JOIN ANALYTICGROUPS2 AS ANALYTIC2CR WITH(#Lock#)" &
                                         "                  ON (ENTRCr.fANALYTIC2CR = ANALYTIC2CR.fCODE) "

                    If SignAccountCode Then
                        .CommandText = .CommandText & " " &
                                             "        INNER JOIN CHARTOFACC AS COA WITH(#Lock#)" &
                                             "                  ON ((ENTRDb.fACCDB   = COA.fACC AND COA.fPATH LIKE @AccPathDb)" &
                                             "                     OR (ENTRDb.fACCCR = COA.fACC AND COA.fPATH LIKE @AccPathCr)" &
                                             "                     ) "
                        ' A leaf account matches its exact trimmed path. A non-leaf account gets
                        ' "!%" appended, so with path P the pattern "P!%" matches every path that
                        ' starts with "P!" but not P itself.
                        .Parameters.Add("@AccPathDb", SqlDbType.NVarChar, 106).Value = AccountDb.Path.Trim & If(AccountDb.Leaf, "", "!%")
                        .Parameters.Add("@AccPathCr", SqlDbType.NVarChar, 106).Value = AccountCr.Path.Trim & If(AccountCr.Leaf, "", "!%")
                    Else
                        ' Separate inner joins, each of which must match. This branch serves a
                        ' single given code, or both codes with AccountCodeSign True.
                        If AccountDb IsNot Nothing Then
                            .CommandText = .CommandText & " " &
                                                 "        INNER JOIN CHARTOFACC AS COADb WITH(#Lock#)" &
                                                 "                  ON (ENTRDb.fACCDB    = COADb.fACC AND COADb.fPATH LIKE @AccPathDb) "
                            .Parameters.Add("@AccPathDb", SqlDbType.NVarChar, 106).Value = AccountDb.Path.Trim & If(AccountDb.Leaf, "", "!%")
                        End If
                        If AccountCr IsNot Nothing Then
                            .CommandText = .CommandText & " " &
                                                 "        INNER JOIN CHARTOFACC AS COACr WITH(#Lock#)" &
                                                 "                  ON (ENTRDb.fACCCR = COACr.fACC AND COACr.fPATH LIKE @AccPathCr) "
                            .Parameters.Add("@AccPathCr", SqlDbType.NVarChar, 106).Value = AccountCr.Path.Trim & If(AccountCr.Leaf, "", "!%")
                        End If
                    End If

                    ' Drafts are dated by their document, so the range is applied to D.fDATE.
                    .CommandText = .CommandText & " WHERE D.fDATE BETWEEN @DateBegin AND @DateEnd "
                    .Parameters.Add("@DateBegin", SqlDbType.SmallDateTime).Value = DateBegin
                    .Parameters.Add("@DateEnd", SqlDbType.SmallDateTime).Value = DateEnd

                    If Not String.IsNullOrWhiteSpace(DocState) Then
                        .CommandText = .CommandText & " AND D.fDOCSTATE = @DocState "
                        ' Example: "2" is sent as 2 and "3" is sent as 99. Text that is not a
                        ' number in the Byte range makes CByte throw before the command runs.
                        .Parameters.Add("@DocState", SqlDbType.TinyInt).Value = If(DocState = "3", CByte(99), CByte(DocState))
                    End If

                    ' Keeps pairs in which at least one of the two partner ID columns on the
                    ' ENTRDb row differs from -1.
                    If mByPartner Then
                        .CommandText = .CommandText & " AND (ENTRDb.fPARTDBID <> -1 OR ENTRDb.fPARTCRID <> -1) "
                    End If

                    ' Both partner IDs given and the Sign flag False gives an OR between the
                    ' sides. When partners are joined, the condition uses the joined PARTNERS
                    ' keys; otherwise it uses the entry columns directly.
                    If PartnerDbID > 0 AndAlso PartnerCrID > 0 AndAlso Not PartnerCodeSign Then

                        If mByPartner OrElse ShowPartners Then
                            .CommandText = .CommandText & " AND (PARTDb.fPARTID = @PartnerDbID  " &
                                                          " OR  PARTCr.fPARTID = @PartnerCrID) "
                        Else
                            .CommandText = .CommandText & " AND (ENTRDb.fPARTDBID = @PartnerDbID  " &
                                                          " OR  ENTRCr.fPARTCRID = @PartnerCrID) "
                        End If

                        .Parameters.Add("@PartnerDbID", SqlDbType.Int).Value = PartnerDbID
                        .Parameters.Add("@PartnerCrID", SqlDbType.Int).Value = PartnerCrID

                    Else
                        ' Independent AND conditions for each side that has a positive ID.
                        If PartnerDbID > 0 Then
                            If mByPartner OrElse ShowPartners Then
                                .CommandText = .CommandText & " AND PARTDb.fPARTID = @PartnerDbID "
                            Else
                                .CommandText = .CommandText & " AND ENTRDb.fPARTDBID = @PartnerDbID "
                            End If
                            .Parameters.Add("@PartnerDbID", SqlDbType.Int).Value = PartnerDbID
                        End If
                        If PartnerCrID > 0 Then
                            If mByPartner OrElse ShowPartners Then
                                .CommandText = .CommandText & " AND PARTCr.fPARTID = @PartnerCrID "
                            Else
                                .CommandText = .CommandText & " AND ENTRCr.fPARTCRID = @PartnerCrID "
                            End If
                            .Parameters.Add("@PartnerCrID", SqlDbType.Int).Value = PartnerCrID
                        End If
                    End If

                    ' Both analytic codes given and the Sign flag False: an entry pair qualifies
                    ' if either side's analytic path matches. Both codes are resolved first, so an
                    ' unknown code throws before any text is added.
                    If Not String.IsNullOrWhiteSpace(Analytic1CodeDb) AndAlso
                       Not String.IsNullOrWhiteSpace(Analytic1CodeCr) AndAlso
                       Not Analytic1CodeSign Then
                        Dim AnDb As AnalyticGroup1CacheRow = BOS.Cache.AnalyticGroup1.GetAnalyticGroup1ByCode(Analytic1CodeDb.Trim, False)
                        Dim AnCr As AnalyticGroup1CacheRow = BOS.Cache.AnalyticGroup1.GetAnalyticGroup1ByCode(Analytic1CodeCr.Trim, False)

                        If AnDb Is Nothing Then Throw New ASException(String.Format(Resources.Resources.Analytic1CodeIsNotExist, Analytic1CodeDb.Trim))
                        If AnCr Is Nothing Then Throw New ASException(String.Format(Resources.Resources.Analytic1CodeIsNotExist, Analytic1CodeCr.Trim))

                        .CommandText = .CommandText & " AND (ANALYTIC1DB.fPATH LIKE @An1PathDb  " &
                                                      " OR  ANALYTIC1CR.fPATH LIKE @An1PathCr) "
                        ' The suffix is the reverse of the account rule. An accumulative group
                        ' gets "!%" and matches the groups below it, while any other group is
                        ' matched by its exact trimmed path. A NULL path from an unmatched LEFT
                        ' JOIN never satisfies LIKE, so entries without that analytic drop out.
                        .Parameters.Add("@An1PathDb", SqlDbType.NVarChar, 106).Value = AnDb.Path.Trim & If(AnDb.Accumulative, "!%", "")
                        .Parameters.Add("@An1PathCr", SqlDbType.NVarChar, 106).Value = AnCr.Path.Trim & If(AnCr.Accumulative, "!%", "")
                    Else
                        If Not String.IsNullOrWhiteSpace(Analytic1CodeDb) Then
                            Dim AnDb As AnalyticGroup1CacheRow = BOS.Cache.AnalyticGroup1.GetAnalyticGroup1ByCode(Analytic1CodeDb.Trim, False)
                            If AnDb Is Nothing Then Throw New ASException(String.Format(Resources.Resources.Analytic1CodeIsNotExist, Analytic1CodeDb.Trim))
                            .CommandText = .CommandText & " AND ANALYTIC1DB.fPATH LIKE @An1PathDb "
                            .Parameters.Add("@An1PathDb", SqlDbType.NVarChar, 106).Value = AnDb.Path.Trim & If(AnDb.Accumulative, "!%", "")
                        End If
                        ' Appending "" leaves the test the same as for the debit code. A Nothing
                        ' value also reads as blank here.
                        If Not String.IsNullOrWhiteSpace(Analytic1CodeCr & "") Then
                            Dim AnCr As AnalyticGroup1CacheRow = BOS.Cache.AnalyticGroup1.GetAnalyticGroup1ByCode(Analytic1CodeCr.Trim, False)
                            If AnCr Is Nothing Then Throw New ASException(String.Format(Resources.Resources.Analytic1CodeIsNotExist, Analytic1CodeCr.Trim))
                            .CommandText = .CommandText & " AND ANALYTIC1CR.fPATH LIKE @An1PathCr "
                            .Parameters.Add("@An1PathCr", SqlDbType.NVarChar, 106).Value = AnCr.Path.Trim & If(AnCr.Accumulative, "!%", "")
                        End If
                    End If


                    ' Analytic group 2 uses the same OR/AND and path rules against its own cache
                    ' and aliases.
                    If Not String.IsNullOrWhiteSpace(Analytic2CodeDb) AndAlso
                       Not String.IsNullOrWhiteSpace(Analytic2CodeCr) AndAlso
                       Not Analytic2CodeSign Then
                        Dim AnDb As AnalyticGroup2CacheRow = BOS.Cache.AnalyticGroup2.GetAnalyticGroup2ByCode(Analytic2CodeDb.Trim, False)
                        Dim AnCr As AnalyticGroup2CacheRow = BOS.Cache.AnalyticGroup2.GetAnalyticGroup2ByCode(Analytic2CodeCr.Trim, False)

                        If AnDb Is Nothing Then Throw New ASException(String.Format(Resources.Resources.Analytic2CodeIsNotExist, Analytic2CodeDb.Trim))
                        If AnCr Is Nothing Then Throw New ASException(String.Format(Resources.Resources.Analytic2CodeIsNotExist, Analytic2CodeCr.Trim))

                        .CommandText = .CommandText & " AND (ANALYTIC2DB.fPATH LIKE @An2PathDb  " &
                                                      " OR  ANALYTIC2CR.fPATH LIKE @An2PathCr) "
                        .Parameters.Add("@An2PathDb", SqlDbType.NVarChar, 106).Value = AnDb.Path.Trim & If(AnDb.Accumulative, "!%", "")
                        .Parameters.Add("@An2PathCr", SqlDbType.NVarChar, 106).Value = AnCr.Path.Trim & If(AnCr.Accumulative, "!%", "")
                    Else
                        If Not String.IsNullOrWhiteSpace(Analytic2CodeDb) Then
                            Dim AnDb As AnalyticGroup2CacheRow = BOS.Cache.AnalyticGroup2.GetAnalyticGroup2ByCode(Analytic2CodeDb.Trim, False)
                            If AnDb Is Nothing Then Throw New ASException(String.Format(Resources.Resources.Analytic2CodeIsNotExist, Analytic2CodeDb.Trim))
                            .CommandText = .CommandText & " AND ANALYTIC2DB.fPATH LIKE @An2PathDb "
                            .Parameters.Add("@An2PathDb", SqlDbType.NVarChar, 106).Value = AnDb.Path.Trim & If(AnDb.Accumulative, "!%", "")
                        End If
                        If Not String.IsNullOrWhiteSpace(Analytic2CodeCr & "") Then
                            Dim AnCr As AnalyticGroup2CacheRow = BOS.Cache.AnalyticGroup2.GetAnalyticGroup2ByCode(Analytic2CodeCr.Trim, False)
                            If AnCr Is Nothing Then Throw New ASException(String.Format(Resources.Resources.Analytic2CodeIsNotExist, Analytic2CodeCr.Trim))
                            .CommandText = .CommandText & " AND ANALYTIC2CR.fPATH LIKE @An2PathCr "
                            .Parameters.Add("@An2PathCr", SqlDbType.NVarChar, 106).Value = AnCr.Path.Trim & If(AnCr.Accumulative, "!%", "")
                        End If
                    End If


                    ' Both currency columns sit on the draft row, so both conditions test ENTRDb.
                    If Not String.IsNullOrWhiteSpace(CurrCodeDb) AndAlso
                       Not String.IsNullOrWhiteSpace(CurrCodeCr) AndAlso
                       Not CurrCodeSign Then
                        .CommandText = .CommandText & " AND (ENTRDb.fCURRCODEDB = @CurrCodeDb   " &
                                                      " OR ENTRDb.fCURRCODECR = @CurrCodeCr) "
                        .Parameters.Add("@CurrCodeDb", SqlDbType.NChar, 3).Value = CurrCodeDb
                        .Parameters.Add("@CurrCodeCr", SqlDbType.NChar, 3).Value = CurrCodeCr
                    Else
                        If Not String.IsNullOrWhiteSpace(CurrCodeDb) Then
                            .CommandText = .CommandText & " AND ENTRDb.fCURRCODEDB = @CurrCodeDb "
                            .Parameters.Add("@CurrCodeDb", SqlDbType.NChar, 3).Value = CurrCodeDb
                        End If
                        If Not String.IsNullOrWhiteSpace(CurrCodeCr) Then
                            .CommandText = .CommandText & " AND ENTRDb.fCURRCODECR = @CurrCodeCr "
                            .Parameters.Add("@CurrCodeCr", SqlDbType.NChar, 3).Value = CurrCodeCr
                        End If
                    End If




                Else
                    ' Posted branch. ENTRIES stores one row per side, and the columns are aliased
                    ' to the same names as the draft branch so that BeforeFillRows can look them
                    ' up either way. fSYSTEMGENERATE and fDBCR exist only here, and fDOCSTATE and
                    ' fORDERNUM only in the draft branch.
                    .CommandText = .CommandText &
                                                 "  ENTRDb.fACC AS fACCDB, ENTRDb.fACCCOR AS fACCCR " &
                                                 ", ENTRDb.fPARTID AS fPARTDBID, ENTRDb.fPARTIDCOR AS fPARTCRID " &
                                                 ", ENTRDb.fCUR AS fCURRCODEDB, ENTRDb.fCURCOR AS fCURRCODECR " &
                                                 ", ENTRDb.fDATE, ENTRDb.fTRANS, ENTRDb.fBASE, ENTRDb.fOP, ENTRDb.fCOMMENT, " &
                                                      "ENTRDb.fSYSTEMGENERATE " &
                                                 ", ENTRDb.fDOCNUM, ENTRDb.fDBCR, ENTRDb.fSUMM " &
                                                 ", CASE ENTRDb.fCUR WHEN @NCC " &
                                                 "                   THEN ENTRCr.fCURSUMM" &
                                                 "                    ELSE ENTRDb.fCURSUMM  " &
                                                 " END AS fCURSUMM " &
                                                 ", D.fDOCTYPE, D.fUSERID "
                    ' If the debit row's currency equals BOS.NCC, fCURSUMM is taken from the
                    ' credit row; otherwise it comes from the debit row itself. Example: debit
                    ' currency equal to NCC and credit row fCURSUMM 150 gives fCURSUMM 150 for the
                    ' pair.
                    .Parameters.Add("@NCC", SqlDbType.NChar, 3).Value = BOS.NCC

                    If mByPartner OrElse ShowPartners Then
                        .CommandText = .CommandText &
                                             ", IsNull(PARTDb.fCAPTION, '')  AS fPARTNAMEDB " &
                                             ", IsNull(PARTDb.fTYPE, '')     AS fPARTGROUPDB " &
                                             ", IsNull(PARTDb.fPARTCODE, '') AS fPARTCODEDB " &
                                             ", IsNull(PARTDb.fTAXCODE, '') AS fTAXCODEDB " &
                                             ", IsNull(PARTDb.fBODY, '') AS fPARTBODYDB " &
                                             ", IsNull(PARTCr.fCAPTION, '')  AS fPARTNAMECR " &
                                             ", IsNull(PARTCr.fTYPE, '')     AS fPARTGROUPCR " &
                                             ", IsNull(PARTCr.fPARTCODE, '') AS fPARTCODECR " &
                                             ", IsNull(PARTCr.fTAXCODE, '') AS fTAXCODECR " &
                                             ", IsNull(PARTCr.fBODY, '') AS fPARTBODYCR "

                    End If

                    If ShowAnalytics1 Then
                        .CommandText = .CommandText & ", ENTRDb.fANALYTIC1 AS fANALYTIC1CODEDB , ENTRDb.fANALYTIC1COR AS fANALYTIC1CODECR " &
                                                      ", IsNull(ANALYTIC1DB.fCAPTION, '')  AS fANALYTIC1NAMEDB , IsNull(ANALYTIC1CR.fCAPTION, '')  AS fANALYTIC1NAMECR "
                    End If
                    If ShowAnalytics2 Then
                        .CommandText = .CommandText & ", ENTRDb.fANALYTIC2 AS fANALYTIC2CODEDB , ENTRDb.fANALYTIC2COR AS fANALYTIC2CODECR " &
                                                      ", IsNull(ANALYTIC2DB.fCAPTION, '')  AS fANALYTIC2NAMEDB , IsNull(ANALYTIC2CR.fCAPTION, '')  AS fANALYTIC2NAMECR "
                    End If

                    ' ENTRDb is restricted to rows with fDBCR = 1 and ENTRCr to rows with fDBCR =
                    ' 0 of the same transaction, so each debit row is paired with the credit row
                    ' of its transaction. The credit account is read from the debit row's fACCCOR.
                    .CommandText = .CommandText & " " &
                                         " FROM ENTRIES AS ENTRDb WITH(#Lock#) " &
                                         "         INNER JOIN ENTRIES AS ENTRCr WITH(#Lock#)" &
                                         "                  ON (ENTRDb.fBASE = ENTRCr.fBASE AND ENTRDb.fTRANS = ENTRCr.fTRANS" &
                                         "                     AND ENTRCr.fDBCR = 0 AND ENTRDb.fDBCR = 1)" &
                                         "          INNER JOIN DOCUMENTS AS D WITH(#Lock#)" &
                                         "                  ON (ENTRDb.fBASE = D.fISN) "

                    ' Here each side's partner comes from its own row's fPARTID, rather than from
                    ' separate debit and credit columns as in the draft table.
                    If mByPartner OrElse ShowPartners Then
                        .CommandText = .CommandText & " " &
                                             "   LEFT OUTER JOIN PARTNERS AS PARTDb WITH(#Lock#)" &
                                             "                  ON (ENTRDb.fPARTID = PARTDb.fPARTID)" &
                                             "     LEFT OUTER JOIN PARTNERS AS PARTCr WITH(#Lock#)" &
                                             "                  ON (ENTRCr.fPARTID = PARTCr.fPARTID) "
                        If mByPartner Then
                            If PartnerDbID <= 0 AndAlso Not String.IsNullOrWhiteSpace(PartnerGroupDb) Then
                                .CommandText = .CommandText &
                                                 "   LEFT OUTER JOIN PARTTYPE AS GRDb WITH(#Lock#)" &
                                                 "                 ON (GRDb.fCODE = PARTDb.fTYPE) "
                            End If
                            If PartnerCrID <= 0 AndAlso Not String.IsNullOrWhiteSpace(PartnerGroupCr) Then
                                .CommandText = .CommandText &
                                                 "   LEFT OUTER JOIN PARTTYPE AS GRCr WITH(#Lock#)" &
                                                 "                 ON (GRCr.fCODE = PARTCr.fTYPE) "
                            End If
                        End If
                    End If

                    .CommandText = .CommandText & " " &
                                         "   LEFT OUTER JOIN ANALYTICGROUPS1 AS ANALYTIC1DB WITH(#Lock#)" &
                                         "                  ON (ENTRDb.fANALYTIC1 = ANALYTIC1DB.fCODE)" &
                                         "     LEFT OUTER JOIN ANALYTICGROUPS1 AS ANALYTIC1CR WITH(#Lock#)" &
                                         "                  ON (ENTRCr.fANALYTIC1 = ANALYTIC1CR.fCODE) "

                    .CommandText = .CommandText & " " &
                                         "   LEFT OUTER JOIN ANALYTICGROUPS2 AS ANALYTIC2DB WITH(#Lock#)" &
                                         "                  ON (ENTRDb.fANALYTIC2 = ANALYTIC2DB.fCODE)" &
                                         "     LEFT OUTER JOIN ANALYTICGROUPS2 AS ANALYTIC2CR WITH(#Lock#)" &
                                         "                  ON (ENTRCr.fANALYTIC2 = ANALYTIC2CR.fCODE) "

                    ' Same OR join as in the draft branch, testing the debit row's fACC and
                    ' fACCCOR. DISTINCT removes rows where both sides match.
                    If SignAccountCode Then
                        .CommandText = .CommandText & " " &
                                             "        INNER JOIN CHARTOFACC AS COA WITH(#Lock#)" &
                                             "                  ON ((ENTRDb.fACC    = COA.fACC AND COA.fPATH LIKE @AccPathDb)" &
                                             "                     OR (ENTRDb.fACCCOR = COA.fACC AND COA.fPATH LIKE @AccPathCr)" &
                                             "                     ) "
                        .Parameters.Add("@AccPathDb", SqlDbType.NVarChar, 106).Value = AccountDb.Path.Trim & If(AccountDb.Leaf, "", "!%")
                        .Parameters.Add("@AccPathCr", SqlDbType.NVarChar, 106).Value = AccountCr.Path.Trim & If(AccountCr.Leaf, "", "!%")
                    Else
                        If AccountDb IsNot Nothing Then
                            .CommandText = .CommandText & " " &
                                                 "        INNER JOIN CHARTOFACC AS COADb WITH(#Lock#)" &
                                                 "                  ON (ENTRDb.fACC    = COADb.fACC AND COADb.fPATH LIKE @AccPathDb) "
                            .Parameters.Add("@AccPathDb", SqlDbType.NVarChar, 106).Value = AccountDb.Path.Trim & If(AccountDb.Leaf, "", "!%")
                        End If
                        If AccountCr IsNot Nothing Then
                            .CommandText = .CommandText & " " &
                                                 "        INNER JOIN CHARTOFACC AS COACr WITH(#Lock#)" &
                                                 "                  ON (ENTRDb.fACCCOR = COACr.fACC AND COACr.fPATH LIKE @AccPathCr) "
                            .Parameters.Add("@AccPathCr", SqlDbType.NVarChar, 106).Value = AccountCr.Path.Trim & If(AccountCr.Leaf, "", "!%")
                        End If
                    End If

                    ' Posted entries carry their own date, so the range is tested on ENTRDb.fDATE.
                    .CommandText = .CommandText & " WHERE ENTRDb.fDATE BETWEEN @DateBegin AND @DateEnd "
                    .Parameters.Add("@DateBegin", SqlDbType.SmallDateTime).Value = DateBegin
                    .Parameters.Add("@DateEnd", SqlDbType.SmallDateTime).Value = DateEnd

                    ' fPARTIDCOR on the debit row is tested alongside fPARTID, so a pair passes
                    ' when either ID differs from -1.
                    If mByPartner Then
                        .CommandText = .CommandText & " AND (ENTRDb.fPARTID <> -1 OR ENTRDb.fPARTIDCOR <> -1) "
                    End If

                    ' When partners are not joined, the credit-side condition is tested on
                    ' ENTRCr.fPARTID, the credit row's own partner.
                    If PartnerDbID > 0 AndAlso PartnerCrID > 0 AndAlso Not PartnerCodeSign Then

                        If mByPartner OrElse ShowPartners Then
                            .CommandText = .CommandText & " AND (PARTDb.fPARTID = @PartnerDbID  " &
                                                          " OR  PARTCr.fPARTID = @PartnerCrID) "
                        Else
                            .CommandText = .CommandText & " AND (ENTRDb.fPARTID = @PartnerDbID  " &
                                                          " OR  ENTRCr.fPARTID = @PartnerCrID) "
                        End If

                        .Parameters.Add("@PartnerDbID", SqlDbType.Int).Value = PartnerDbID
                        .Parameters.Add("@PartnerCrID", SqlDbType.Int).Value = PartnerCrID
                    Else
                        If PartnerDbID > 0 Then
                            If mByPartner OrElse ShowPartners Then
                                .CommandText = .CommandText & " AND PARTDb.fPARTID = @PartnerDbID "
                            Else
                                .CommandText = .CommandText & " AND ENTRDb.fPARTID = @PartnerDbID "
                            End If
                            .Parameters.Add("@PartnerDbID", SqlDbType.Int).Value = PartnerDbID
                        End If
                        If PartnerCrID > 0 Then
                            If mByPartner OrElse ShowPartners Then
                                .CommandText = .CommandText & " AND PARTCr.fPARTID = @PartnerCrID "
                            Else
                                .CommandText = .CommandText & " AND ENTRCr.fPARTID = @PartnerCrID "
                            End If
                            .Parameters.Add("@PartnerCrID", SqlDbType.Int).Value = PartnerCrID
                        End If
                    End If

                    ' Analytic 1 conditions on the posted query; the aliases are joined through
                    ' fANALYTIC1 of each side's row.
                    If Not String.IsNullOrWhiteSpace(Analytic1CodeDb) AndAlso
                       Not String.IsNullOrWhiteSpace(Analytic1CodeCr) AndAlso
                       Not Analytic1CodeSign Then
                        Dim AnDb As AnalyticGroup1CacheRow = BOS.Cache.AnalyticGroup1.GetAnalyticGroup1ByCode(Analytic1CodeDb.Trim, False)
                        Dim AnCr As AnalyticGroup1CacheRow = BOS.Cache.AnalyticGroup1.GetAnalyticGroup1ByCode(Analytic1CodeCr.Trim, False)

                        If AnDb Is Nothing Then Throw New ASException(String.Format(Resources.Resources.Analytic1CodeIsNotExist, Analytic1CodeDb.Trim))
                        If AnCr Is Nothing Then Throw New ASException(String.Format(Resources.Resources.Analytic1CodeIsNotExist, Analytic1CodeCr.Trim))

                        .CommandText = .CommandText & " AND (ANALYTIC1DB.fPATH LIKE @An1PathDb  " &
                                                      " OR  ANALYTIC1CR.fPATH LIKE @An1PathCr) "
                        .Parameters.Add("@An1PathDb", SqlDbType.NVarChar, 106).Value = AnDb.Path.Trim & If(AnDb.Accumulative, "!%", "")
                        .Parameters.Add("@An1PathCr", SqlDbType.NVarChar, 106).Value = AnCr.Path.Trim & If(AnCr.Accumulative, "!%", "")
                    Else
                        If Not String.IsNullOrWhiteSpace(Analytic1CodeDb) Then
                            Dim AnDb As AnalyticGroup1CacheRow = BOS.Cache.AnalyticGroup1.GetAnalyticGroup1ByCode(Analytic1CodeDb.Trim, False)
                            If AnDb Is Nothing Then Throw New ASException(String.Format(Resources.Resources.Analytic1CodeIsNotExist, Analytic1CodeDb.Trim))
                            .CommandText = .CommandText & " AND ANALYTIC1DB.fPATH LIKE @An1PathDb "
                            .Parameters.Add("@An1PathDb", SqlDbType.NVarChar, 106).Value = AnDb.Path.Trim & If(AnDb.Accumulative, "!%", "")
                        End If
                        If Not String.IsNullOrWhiteSpace(Analytic1CodeCr & "") Then
                            Dim AnCr As AnalyticGroup1CacheRow = BOS.Cache.AnalyticGroup1.GetAnalyticGroup1ByCode(Analytic1CodeCr.Trim, False)
                            If AnCr Is Nothing Then Throw New ASException(String.Format(Resources.Resources.Analytic1CodeIsNotExist, Analytic1CodeCr.Trim))
                            .CommandText = .CommandText & " AND ANALYTIC1CR.fPATH LIKE @An1PathCr "
                            .Parameters.Add("@An1PathCr", SqlDbType.NVarChar, 106).Value = AnCr.Path.Trim & If(AnCr.Accumulative, "!%", "")
                        End If
                    End If


                    ' Analytic 2 conditions, mirroring the analytic 1 block for the second group.
                    If Not String.IsNullOrWhiteSpace(Analytic2CodeDb) AndAlso
                       Not String.IsNullOrWhiteSpace(Analytic2CodeCr) AndAlso
                       Not Analytic2CodeSign Then
                        Dim AnDb As AnalyticGroup2CacheRow = BOS.Cache.AnalyticGroup2.GetAnalyticGroup2ByCode(Analytic2CodeDb.Trim, False)
                        Dim AnCr As AnalyticGroup2CacheRow = BOS.Cache.AnalyticGroup2.GetAnalyticGroup2ByCode(Analytic2CodeCr.Trim, False)

                        If AnDb Is Nothing Then Throw New ASException(String.Format(Resources.Resources.Analytic2CodeIsNotExist, Analytic2CodeDb.Trim))
                        If AnCr Is Nothing Then Throw New ASException(String.Format(Resources.Resources.Analytic2CodeIsNotExist, Analytic2CodeCr.Trim))

                        .CommandText = .CommandText & " AND (ANALYTIC2DB.fPATH LIKE @An2PathDb  " &
                                                      " OR  ANALYTIC2CR.fPATH LIKE @An2PathCr) "
                        .Parameters.Add("@An2PathDb", SqlDbType.NVarChar, 106).Value = AnDb.Path.Trim & If(AnDb.Accumulative, "!%", "")
                        .Parameters.Add("@An2PathCr", SqlDbType.NVarChar, 106).Value = AnCr.Path.Trim & If(AnCr.Accumulative, "!%", "")
                    Else
                        If Not String.IsNullOrWhiteSpace(Analytic2CodeDb) Then
                            Dim AnDb As AnalyticGroup2CacheRow = BOS.Cache.AnalyticGroup2.GetAnalyticGroup2ByCode(Analytic2CodeDb.Trim, False)
                            If AnDb Is Nothing Then Throw New ASException(String.Format(Resources.Resources.Analytic2CodeIsNotExist, Analytic2CodeDb.Trim))
                            .CommandText = .CommandText & " AND ANALYTIC2DB.fPATH LIKE @An2PathDb "
                            .Parameters.Add("@An2PathDb", SqlDbType.NVarChar, 106).Value = AnDb.Path.Trim & If(AnDb.Accumulative, "!%", "")
                        End If
                        If Not String.IsNullOrWhiteSpace(Analytic2CodeCr & "") Then
                            Dim AnCr As AnalyticGroup2CacheRow = BOS.Cache.AnalyticGroup2.GetAnalyticGroup2ByCode(Analytic2CodeCr.Trim, False)
                            If AnCr Is Nothing Then Throw New ASException(String.Format(Resources.Resources.Analytic2CodeIsNotExist, Analytic2CodeCr.Trim))
                            .CommandText = .CommandText & " AND ANALYTIC2CR.fPATH LIKE @An2PathCr "
                            .Parameters.Add("@An2PathCr", SqlDbType.NVarChar, 106).Value = AnCr.Path.Trim & If(AnCr.Accumulative, "!%", "")
                        End If
                    End If

                    ' Currency conditions on the posted query use the debit row's fCUR and fCURCOR
                    ' columns.
                    If Not String.IsNullOrWhiteSpace(CurrCodeDb) AndAlso
                       Not String.IsNullOrWhiteSpace(CurrCodeCr) AndAlso
                       Not CurrCodeSign Then
                        .CommandText = .CommandText & " AND (ENTRDb.fCUR    = @CurrCodeDb   " &
                                                      " OR ENTRDb.fCURCOR = @CurrCodeCr) "
                        .Parameters.Add("@CurrCodeDb", SqlDbType.NChar, 3).Value = CurrCodeDb
                        .Parameters.Add("@CurrCodeCr", SqlDbType.NChar, 3).Value = CurrCodeCr
                    Else
                        If Not String.IsNullOrWhiteSpace(CurrCodeDb) Then
                            .CommandText = .CommandText & " AND ENTRDb.fCUR = @CurrCodeDb "
                            .Parameters.Add("@CurrCodeDb", SqlDbType.NChar, 3).Value = CurrCodeDb
                        End If
                        If Not String.IsNullOrWhiteSpace(CurrCodeCr) Then
                            .CommandText = .CommandText & " AND ENTRDb.fCURCOR = @CurrCodeCr "
                            .Parameters.Add("@CurrCodeCr", SqlDbType.NChar, 3).Value = CurrCodeCr
                        End If
                    End If
                End If

                ' Shared by both sources, because both queries join DOCUMENTS as D. The fragment
                ' returned by CreateListCondition is appended as is after the existing conditions.
                If Not String.IsNullOrWhiteSpace(DocType) Then
                    .CommandText = .CommandText & StringExtension.CreateListCondition("+ " & DocType, "D.fDOCTYPE", ",", True) & " "
                End If

                If mByPartner Then
                    Dim PartnerGroup As PartnerGroupRow
                    ' The OR form needs both group codes, both partner IDs zero or below, and
                    ' PartnerGroupSign False. Each side then matches its own group code or any
                    ' group path below it.
                    If PartnerDbID <= 0 AndAlso Not String.IsNullOrWhiteSpace(PartnerGroupDb) AndAlso PartnerCrID <= 0 AndAlso Not String.IsNullOrWhiteSpace(PartnerGroupCr) AndAlso Not PartnerGroupSign Then
                        .CommandText = .CommandText & " AND ((GRDb.fCODE = @PartnerGroupDb OR GRDb.fPATH LIKE @PathDb)   " &
                                                      " OR (GRCr.fCODE = @PartnerGroupCr OR GRCr.fPATH LIKE @PathCr)) "
                        ' The code is looked up untrimmed, but the error message shows it trimmed.
                        ' The untrimmed value is also what goes into the five-character nchar
                        ' parameter.
                        PartnerGroup = BOS.Cache.PartnerGroup.GetPartnerGroupByCode(PartnerGroupDb)
                        If PartnerGroup Is Nothing Then Throw New ASException(String.Format(Resources.Resources.PartnerGroupCodeNotExist, PartnerGroupDb.Trim))
                        .Parameters.Add("@PartnerGroupDb", SqlDbType.NChar, 5).Value = PartnerGroupDb
                        ' Only "!%" is appended, so the path test covers descendants only. The
                        ' group itself is matched through the fCODE comparison on the line before.
                        .Parameters.Add("@PathDb", SqlDbType.NVarChar, 50).Value = PartnerGroup.Path.Trim & "!%"

                        PartnerGroup = BOS.Cache.PartnerGroup.GetPartnerGroupByCode(PartnerGroupCr)
                        If PartnerGroup Is Nothing Then Throw New ASException(String.Format(Resources.Resources.PartnerGroupCodeNotExist, PartnerGroupCr.Trim))
                        .Parameters.Add("@PartnerGroupCr", SqlDbType.NChar, 5).Value = PartnerGroupCr
                        .Parameters.Add("@PathCr", SqlDbType.NVarChar, 50).Value = PartnerGroup.Path.Trim & "!%"

                    Else
                        ' Separate AND conditions for each side that has a group code and no
                        ' positive partner ID. A group is ignored on any side where a partner ID
                        ' was given.
                        If PartnerDbID <= 0 AndAlso Not String.IsNullOrWhiteSpace(PartnerGroupDb) Then
                            PartnerGroup = BOS.Cache.PartnerGroup.GetPartnerGroupByCode(PartnerGroupDb)
                            If PartnerGroup Is Nothing Then Throw New ASException(String.Format(Resources.Resources.PartnerGroupCodeNotExist, PartnerGroupDb.Trim))
                            .CommandText = .CommandText & " AND (GRDb.fCODE = @PartnerGroupDb OR GRDb.fPATH LIKE @PathDb) "
                            .Parameters.Add("@PartnerGroupDb", SqlDbType.NChar, 5).Value = PartnerGroupDb
                            .Parameters.Add("@PathDb", SqlDbType.NVarChar, 50).Value = PartnerGroup.Path.Trim & "!%"
                        End If
                        If PartnerCrID <= 0 AndAlso Not String.IsNullOrWhiteSpace(PartnerGroupCr) Then
                            PartnerGroup = BOS.Cache.PartnerGroup.GetPartnerGroupByCode(PartnerGroupCr)
                            If PartnerGroup Is Nothing Then Throw New ASException(String.Format(Resources.Resources.PartnerGroupCodeNotExist, PartnerGroupCr.Trim))
                            .CommandText = .CommandText & " AND (GRCr.fCODE = @PartnerGroupCr OR GRCr.fPATH LIKE @PathCr) "
                            .Parameters.Add("@PartnerGroupCr", SqlDbType.NChar, 5).Value = PartnerGroupCr
                            .Parameters.Add("@PathCr", SqlDbType.NVarChar, 50).Value = PartnerGroup.Path.Trim & "!%"
                        End If
                    End If
                End If
                ' A key limits the query to one document base and adds no ORDER BY. Without a key,
                ' drafts are ordered by document date and order number, and posted entries by
                ' entry date, with base and transaction number breaking ties.
                If Key IsNot Nothing Then
                    .CommandText = .CommandText & " AND ENTRDb.fBASE = @Base "
                    .Parameters.Add("@Base", SqlDbType.UniqueIdentifier).Value = CType(Key, Guid)
                ElseIf mDraftEntries Then
                    .CommandText = .CommandText & " ORDER BY D.fDATE, D.fORDERNUM, ENTRDb.fBASE, ENTRDb.fTRANS "
                Else
                    .CommandText = .CommandText & " ORDER BY ENTRDb.fDATE, ENTRDb.fBASE, ENTRDb.fTRANS "
                End If
            End With

            ' The command is returned unexecuted. The caller owns it and the connection taken from
            ' BOS.
            Return SQL
        End Function

#End Region

#Region "DataReader"
        ''' <summary>
        ''' Column positions are cached once per result set by BeforeFillRows, so the per-row reads
        ''' avoid name lookups. Fields for columns the current flags leave out are never set and are
        ''' also never read, because the same flags guard both places.
        ''' </summary>
        Dim fBaseOrdinal As Int32
        Dim fTransOrdinal As Int32
        Dim fOpOrdinal As Int32
        Dim fDateOrdinal As Int32
        Dim fDocNumOrdinal As Int32
        Dim fDocTypeOrdinal As Int32
        Dim fDocStateOrdinal As Int32
        Dim fAccountCodeDbOrdinal As Int32
        Dim fAccountCodeCrOrdinal As Int32
        Dim fCurrCodeDbOrdinal As Int32
        Dim fCurrCodeCrOrdinal As Int32
        Dim fPartDbIDOrdinal As Int32
        Dim fPartCrIDOrdinal As Int32
        Dim fPartCodeDbOrdinal As Int32
        Dim fPartCodeCrOrdinal As Int32
        Dim fPartNameDbOrdinal As Int32
        Dim fPartNameCrOrdinal As Int32
        Dim fPartTaxCodeDbOrdinal As Int32
        Dim fPartTaxCodeCrOrdinal As Int32
        Dim fPartGroupDbOrdinal As Int32
        Dim fPartGroupCrOrdinal As Int32
        Dim fAnalytic1CodeDbOrdinal As Int32
        Dim fAnalytic1CodeCrOrdinal As Int32
        Dim fAnalytic1NameDbOrdinal As Int32
        Dim fAnalytic1NameCrOrdinal As Int32
        Dim fAnalytic2CodeDbOrdinal As Int32
        Dim fAnalytic2CodeCrOrdinal As Int32
        Dim fAnalytic2NameDbOrdinal As Int32
        Dim fAnalytic2NameCrOrdinal As Int32
        Dim fSummOrdinal As Int32
        Dim fCurrSummOrdinal As Int32
        Dim fCommentOrdinal As Int32
        Dim fSystemGenerateOrdinal As Int32
        Dim fUserIdOrdinal As Int32
        Dim fPartBodyDbOrdinal As Int32
        Dim fPartBodyCrOrdinal As Int32

        ''' <summary>
        ''' Resolves every column name the query produced. GetOrdinal throws when a name is absent,
        ''' so the conditions here must mirror the SELECT branches: fDOCSTATE only for drafts,
        ''' fSYSTEMGENERATE only for posted entries, and the partner and analytic columns only under
        ''' their flags.
        ''' </summary>
        Protected Overrides Sub BeforeFillRows(ByVal reader As SqlClient.SqlDataReader)
            With reader
                fBaseOrdinal = .GetOrdinal("fBASE")
                fTransOrdinal = .GetOrdinal("fTRANS")
                fOpOrdinal = .GetOrdinal("fOP")
                fDateOrdinal = .GetOrdinal("fDATE")
                fDocNumOrdinal = .GetOrdinal("fDOCNUM")
                fDocTypeOrdinal = .GetOrdinal("fDOCTYPE")
                If mDraftEntries Then
                    fDocStateOrdinal = .GetOrdinal("fDOCSTATE")
                End If
                fAccountCodeDbOrdinal = .GetOrdinal("fACCDB")
                fAccountCodeCrOrdinal = .GetOrdinal("fACCCR")
                fCurrCodeDbOrdinal = .GetOrdinal("fCURRCODEDB")
                fCurrCodeCrOrdinal = .GetOrdinal("fCURRCODECR")
                fPartDbIDOrdinal = .GetOrdinal("fPARTDBID")
                fPartCrIDOrdinal = .GetOrdinal("fPARTCRID")
                If mByPartner OrElse ShowPartners Then
                    fPartCodeDbOrdinal = .GetOrdinal("fPARTCODEDB")
                    fPartCodeCrOrdinal = .GetOrdinal("fPARTCODECR")
                    fPartNameDbOrdinal = .GetOrdinal("fPARTNAMEDB")
                    fPartNameCrOrdinal = .GetOrdinal("fPARTNAMECR")
                    fPartGroupDbOrdinal = .GetOrdinal("fPARTGROUPDB")
                    fPartGroupCrOrdinal = .GetOrdinal("fPARTGROUPCR")
                    fPartTaxCodeDbOrdinal = .GetOrdinal("fTAXCODEDB")
                    fPartTaxCodeCrOrdinal = .GetOrdinal("fTAXCODECR")
                    fPartBodyDbOrdinal = .GetOrdinal("fPARTBODYDB")
                    fPartBodyCrOrdinal = .GetOrdinal("fPARTBODYCR")
                End If
                If ShowAnalytics1 Then
                    fAnalytic1CodeDbOrdinal = .GetOrdinal("fANALYTIC1CODEDB")
                    fAnalytic1NameDbOrdinal = .GetOrdinal("fANALYTIC1NAMEDB")
                    fAnalytic1CodeCrOrdinal = .GetOrdinal("fANALYTIC1CODECR")
                    fAnalytic1NameCrOrdinal = .GetOrdinal("fANALYTIC1NAMECR")
                End If
                If ShowAnalytics2 Then
                    fAnalytic2CodeDbOrdinal = .GetOrdinal("fANALYTIC2CODEDB")
                    fAnalytic2NameDbOrdinal = .GetOrdinal("fANALYTIC2NAMEDB")
                    fAnalytic2CodeCrOrdinal = .GetOrdinal("fANALYTIC2CODECR")
                    fAnalytic2NameCrOrdinal = .GetOrdinal("fANALYTIC2NAMECR")
                End If
                fSummOrdinal = .GetOrdinal("fSUMM")
                fCurrSummOrdinal = .GetOrdinal("fCURSUMM")
                fCommentOrdinal = .GetOrdinal("fCOMMENT")
                If Not mDraftEntries Then
                    fSystemGenerateOrdinal = .GetOrdinal("fSYSTEMGENERATE")
                End If
                fUserIdOrdinal = .GetOrdinal("fUSERID")
            End With
        End Sub
        ''' <summary>
        ''' Builds one TransactionsJournalRow for each reader row, using the ordinals cached in
        ''' BeforeFillRows. The typed getters require matching column types: smallint for fTRANS and
        ''' fUSERID, tinyint for fDOCTYPE, and a uniqueidentifier for fBASE.
        ''' </summary>
        Protected Overrides Sub ProcessDataReaderRow(ByVal reader As SqlClient.SqlDataReader)
            Dim Row As TransactionsJournalRow = New TransactionsJournalRow(Schema)
            With Row
                .Base = reader.GetGuid(fBaseOrdinal)
                .Trans = reader.GetInt16(fTransOrdinal)
                .Op = reader.GetString(fOpOrdinal)
                ' Each row is stamped with the name of the database it was read from.
                .DatabaseName = BOS.DatabaseName
                .Date = reader.GetDateTime(fDateOrdinal)
                .DocNum = reader.GetString(fDocNumOrdinal)
                ' The stored byte is cast to DocumentType. DecodeDocType then derives the display
                ' text kept in DocType.
                .fDocType = CType(reader.GetByte(fDocTypeOrdinal), DocumentType)
                .DocType = DecodeDocType(.fDocType, False)

                If mDraftEntries Then
                    ' Only the draft query selects the document state, so posted rows leave these
                    ' properties untouched.
                    .fDocState = reader.GetByte(fDocStateOrdinal)
                    .DocState = Core.DocumentStates.Decode(.fDocState)
                End If

                .AccountCodeDb = reader.GetString(fAccountCodeDbOrdinal)
                .AccountCodeCr = reader.GetString(fAccountCodeCrOrdinal)
                .CurrCodeDb = reader.GetString(fCurrCodeDbOrdinal)
                .CurrCodeCr = reader.GetString(fCurrCodeCrOrdinal)
                .PartDbID = reader.GetInt32(fPartDbIDOrdinal)
                .PartCrID = reader.GetInt32(fPartCrIDOrdinal)
                ' The IsNull wrappers in the SELECT let these GetString calls receive empty
                ' strings for entries whose partner row did not join.
                If mByPartner OrElse ShowPartners Then
                    .PartCodeDb = reader.GetString(fPartCodeDbOrdinal)
                    .PartCodeCr = reader.GetString(fPartCodeCrOrdinal)
                    .PartNameDb = reader.GetString(fPartNameDbOrdinal)
                    .PartNameCr = reader.GetString(fPartNameCrOrdinal)
                    .PartGroupDb = reader.GetString(fPartGroupDbOrdinal)
                    .PartGroupCr = reader.GetString(fPartGroupCrOrdinal)
                    .PartTaxCodeDb = reader.GetString(fPartTaxCodeDbOrdinal)
                    .PartTaxCodeCr = reader.GetString(fPartTaxCodeCrOrdinal)
                    ' The body text feeds the Partner extension columns the constructor bound to
                    ' DBBody and CRBody.
                    If (Not reader.IsDBNull(fPartBodyDbOrdinal)) Then
                        .DBBody = reader.GetString(fPartBodyDbOrdinal)
                    End If
                    If (Not reader.IsDBNull(fPartBodyCrOrdinal)) Then
                        .CRBody = reader.GetString(fPartBodyCrOrdinal)
                    End If
                End If
                ' Analytic values are read only when the matching Show flag added their columns to
                ' the SELECT.
                If ShowAnalytics1 Then
                    .Analytic1CodeDb = reader.GetString(fAnalytic1CodeDbOrdinal)
                    .Analytic1NameDb = reader.GetString(fAnalytic1NameDbOrdinal)
                    .Analytic1CodeCr = reader.GetString(fAnalytic1CodeCrOrdinal)
                    .Analytic1NameCr = reader.GetString(fAnalytic1NameCrOrdinal)
                End If

                If ShowAnalytics2 Then
                    .Analytic2CodeDb = reader.GetString(fAnalytic2CodeDbOrdinal)
                    .Analytic2NameDb = reader.GetString(fAnalytic2NameDbOrdinal)
                    .Analytic2CodeCr = reader.GetString(fAnalytic2CodeCrOrdinal)
                    .Analytic2NameCr = reader.GetString(fAnalytic2NameCrOrdinal)
                End If
                .Summ = reader.GetDecimal(fSummOrdinal)
                .CurrSumm = reader.GetDecimal(fCurrSummOrdinal)
                .Comment = reader.GetString(fCommentOrdinal)
                ' System-generated marking exists only for posted entries, so draft rows leave it
                ' unset.
                If (Not mDraftEntries) Then
                    .IsSystemGenerated = reader.GetBoolean(fSystemGenerateOrdinal)
                End If
                ' The user ID is resolved through the users cache. An ID with no cached user gives
                ' an empty UserName instead of an error.
                Dim User As UsersRow = BOS.Cache.Users(reader.GetInt16(fUserIdOrdinal))
                .UserName = If(User Is Nothing, "", User.Name)
            End With
            ' The finished row is handed to the base class. Nothing else keeps a reference to it
            ' here.
            MyBase.AddRow(Row)
        End Sub
#End Region

    End Class

End Namespace
