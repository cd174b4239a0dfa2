' Builds a balance report with one line per account, currency and partner, optionally split
' further by the first and second analytic codes. The grouped ACCREST query decides which
' combinations appear, and BOS.CS.SplitRem turns each sum into debit and credit according to the
' account type. AfterFillRows then replaces those balances with figures from
' BOS.CS.GetRemByPartAndAnalytics for the Date property, so Date must be set before the rows are
' filled. The two analytic flags fixed in the constructor must shape the select list, joins,
' grouping, ordering and column reads alike.
Namespace Reports

    Public Class AccRemByAnalyticsDataProvider
        Inherits Core.DataProviderBase(Of AccRemByAnalyticsRow, BusinessObjectsServer)

        ''' <summary>
        ''' Column positions cached by BeforeFillRows so each row is read by ordinal; the analytic
        ''' code and caption ordinals stay 0 when their flag is off and are then never read.
        ''' </summary>
        Private fAccOrdinal As Integer
        Private fAccCaptionOrdinal As Integer
        Private fAccTypeOrdinal As Integer
        Private fIdentOrdinal As Integer
        Private fAnalytic1Ordinal As Integer
        Private fAnalytic2Ordinal As Integer
        Private fCurrCodeOrdinal As Integer
        Private fCurrRemOrdinal As Integer
        Private fNCCRemOrdinal As Integer
        Private fPartIDOrdinal As Integer
        Private fPartCodeOrdinal As Integer
        Private fPartCaptionOrdinal As Integer
        Private fPartGroupOrdinal As Integer
        Private fAnalytic1CodeOrdinal As Integer
        Private fAnalytic1CaptionOrdinal As Integer
        Private fAnalytic2CodeOrdinal As Integer
        Private fAnalytic2CaptionOrdinal As Integer

        ''' <summary>
        ''' Balance date used only in AfterFillRows; the SQL query itself has no date filter.
        ''' </summary>
        Public Property [Date] As Date

        ''' <summary>
        ''' True adds that analytic's code and caption to the select list, join, grouping and
        ''' ordering, splitting rows by it; False leaves the row's code and caption as empty
        ''' strings.
        ''' </summary>
        Private mByAnalytic1Rem As Boolean
        Private mByAnalytic2Rem As Boolean

        ''' <summary>
        ''' Both analytic splits default to on, and the report query runs with the read-uncommitted
        ''' lock mode.
        ''' </summary>
        Friend Sub New(BOS As BusinessObjectsServer, Optional ByVal ByAnalytic1Rem As Boolean = True, Optional ByVal ByAnalytic2Rem As Boolean = True)
            MyBase.New(BOS)

            mByAnalytic1Rem = ByAnalytic1Rem
            mByAnalytic2Rem = ByAnalytic2Rem
            Me.LockMode = Core.LockReplacmentMode.ReadUnCommitted
            End Sub

        Protected Overrides Function MakeSQLCommand() As System.Data.SqlClient.SqlCommand
            Return InnerMakeUpdatedSQLCommand()
            End Function

        ''' <summary>
        ''' The Key argument is not used here. Example with ByAnalytic1Rem True and ByAnalytic2Rem
        ''' False: the select gains fANALYTIC1CODE and fANALYTIC1CAPTION, ANALYTICGROUPS1 is
        ''' left-joined, grouping adds ACCREST.fANALYTIC1 and ANALYTIC1.fCAPTION, and ordering
        ''' becomes account, partner code, fANALYTIC1CODE, currency.
        ''' </summary>
        Private Function InnerMakeUpdatedSQLCommand(Optional Key As Object = Nothing) As SqlClient.SqlCommand
            Dim SelectSQL As String = ""
            Dim FromSQL As String = ""
            Dim WhereSQL As String = ""
            Dim Cmd As New SqlClient.SqlCommand

            With Cmd
                .Connection = BOS.Connection()
                .CommandTimeout = BOS.ReportQueryTimeout

                ' Partner and analytic text columns are wrapped in isnull so an unmatched left
                ' join yields an empty string, which GetString can read where a database null
                ' would throw.
                SelectSQL = " SELECT  " & _
                            " ACCREST.fACC, fCUR, SUM(fCURREM) AS CURREM, SUM(fREM) AS REM" & _
                            " , CHARTOFACC.fIDENT, " & _
                            " CHARTOFACC.fANALYTIC1," & _
                            " CHARTOFACC.fANALYTIC2 ," & _
                            " CHARTOFACC.fTYPE, CHARTOFACC.fCAPTION AS fACCCAPTION ," & _
                            " ACCREST.fPARTID, isnull(fPARTCODE,'') as fPARTCODE, isnull(PART.fCAPTION,'') AS fPARTCAPTION" & _
                            " , isnull(PART.fTYPE,'') AS fPARTGROUP "
                If mByAnalytic1Rem Then
                    SelectSQL = SelectSQL & _
                                ", isnull(ACCREST.fANALYTIC1,'') AS fANALYTIC1CODE, isnull(ANALYTIC1.fCAPTION,'') AS fANALYTIC1CAPTION "
                End If

                If mByAnalytic2Rem Then
                    SelectSQL = SelectSQL & _
                                ", isnull(ACCREST.fANALYTIC2,'') AS fANALYTIC2CODE, isnull(ANALYTIC2.fCAPTION,'') AS fANALYTIC2CAPTION "
                End If


                ' The inner join drops ACCREST rows whose account has no CHARTOFACC entry, while
                ' the left joins keep rows lacking a partner or analytic group.
                FromSQL = " FROM ACCREST WITH(#Lock#) " & _
                            "INNER JOIN CHARTOFACC WITH(#Lock#) " & _
                            "           ON (ACCREST.fACC = CHARTOFACC.fACC) " & _
                            " LEFT JOIN PARTNERS AS PART WITH(#Lock#) " & _
                            "           ON (PART.fPARTID = ACCREST.fPARTID) "
                If mByAnalytic1Rem Then
                    FromSQL = FromSQL & _
                                " LEFT JOIN ANALYTICGROUPS1 AS ANALYTIC1 WITH(#Lock#) " & _
                                "           ON (ANALYTIC1.fCODE = ACCREST.fANALYTIC1) "
                End If

                If mByAnalytic2Rem Then
                    FromSQL = FromSQL & _
                    " LEFT JOIN ANALYTICGROUPS2 AS ANALYTIC2 WITH(#Lock#) " & _
                    "           ON (ANALYTIC2.fCODE = ACCREST.fANALYTIC2) "
                End If
                ' No filter is applied: every ACCREST row with a matching CHARTOFACC entry is
                ' counted.
                WhereSQL = " WHERE 1 = 1 "

                .CommandText = SelectSQL & FromSQL & WhereSQL
                ' Every non-aggregated select column must appear here, so each optional analytic
                ' column is added under the same flag as in the select; a mismatch makes SQL
                ' Server reject the query.
                .CommandText &= " GROUP BY ACCREST.fACC, fCUR, CHARTOFACC.fIDENT, CHARTOFACC.fANALYTIC1, CHARTOFACC.fANALYTIC2, " & _
                                " CHARTOFACC.fTYPE, CHARTOFACC.fCAPTION, ACCREST.fPARTID, fPARTCODE, PART.fCAPTION, PART.fTYPE "
                If mByAnalytic1Rem Then
                    .CommandText &= ", ACCREST.fANALYTIC1, ANALYTIC1.fCAPTION "
                End If
                If mByAnalytic2Rem Then
                    .CommandText &= ", ACCREST.fANALYTIC2, ANALYTIC2.fCAPTION "
                End If
                ' SQL Server accepts the select aliases in ORDER BY, so the analytic codes sort by
                ' their aliased names.
                .CommandText &= " ORDER BY ACCREST.fACC, fPARTCODE "
                If mByAnalytic1Rem Then
                    .CommandText &= ", fANALYTIC1CODE "
                End If
                If mByAnalytic2Rem Then
                    .CommandText &= ", fANALYTIC2CODE "
                End If
                .CommandText &= ", fCUR "
            End With

            Return Cmd
            End Function

        ''' <summary>
        ''' Must run before ProcessDataReaderRow, which depends on these ordinals. fTYPE resolves to
        ''' the CHARTOFACC account type because the partner type is aliased fPARTGROUP; likewise
        ''' fANALYTIC1 and fANALYTIC2 are the chart-of-accounts flags, the ACCREST codes being
        ''' aliased.
        ''' </summary>
        Protected Overrides Sub BeforeFillRows(reader As SqlClient.SqlDataReader)
            With reader
                fPartIDOrdinal = .GetOrdinal("fPARTID")
                fPartCodeOrdinal = .GetOrdinal("fPARTCODE")
                fPartCaptionOrdinal = .GetOrdinal("fPARTCAPTION")
                fPartGroupOrdinal = .GetOrdinal("fPARTGROUP")
                If mByAnalytic1Rem Then
                    fAnalytic1CodeOrdinal = .GetOrdinal("fANALYTIC1CODE")
                    fAnalytic1CaptionOrdinal = .GetOrdinal("fANALYTIC1CAPTION")
                End If
                If mByAnalytic2Rem Then
                    fAnalytic2CodeOrdinal = .GetOrdinal("fANALYTIC2CODE")
                    fAnalytic2CaptionOrdinal = .GetOrdinal("fANALYTIC2CAPTION")
                End If
                fAccOrdinal = .GetOrdinal("fACC")
                fAccCaptionOrdinal = .GetOrdinal("fACCCAPTION")
                fAccTypeOrdinal = .GetOrdinal("fTYPE")
                fIdentOrdinal = .GetOrdinal("fIDENT")
                fAnalytic1Ordinal = .GetOrdinal("fANALYTIC1")
                fAnalytic2Ordinal = .GetOrdinal("fANALYTIC2")

                fCurrCodeOrdinal = .GetOrdinal("fCUR")
                fCurrRemOrdinal = .GetOrdinal("CURREM")
                fNCCRemOrdinal = .GetOrdinal("REM")
                End With
            End Sub


        ''' <summary>
        ''' Builds one report row per grouped record; the debit and credit values set here are
        ''' overwritten by AfterFillRows.
        ''' </summary>
        Protected Overrides Sub ProcessDataReaderRow(reader As SqlClient.SqlDataReader)
            Dim WorkRow As New AccRemByAnalyticsRow
            Dim [Rem] As Decimal, RemDb As Decimal, RemCr As Decimal

            With WorkRow
                .SyntAcc = reader.GetString(fAccOrdinal)
                .AccCaption = reader.GetString(fAccCaptionOrdinal)
                .Type = reader.GetString(fAccTypeOrdinal)
                .Ident = reader.GetBoolean(fIdentOrdinal)
                If mByAnalytic1Rem Then
                    .Analytic1 = reader.GetBoolean(fAnalytic1Ordinal)
                End If
                If mByAnalytic2Rem Then
                    .Analytic2 = reader.GetBoolean(fAnalytic2Ordinal)
                End If
                .PartID = reader.GetInt32(fPartIDOrdinal)
                .PartCode = reader.GetString(fPartCodeOrdinal)
                .PartCaption = reader.GetString(fPartCaptionOrdinal)
                .PartGroup = reader.GetString(fPartGroupOrdinal)
                If mByAnalytic1Rem Then
                    .Analytic1Code = reader.GetString(fAnalytic1CodeOrdinal)
                    .Analytic1Caption = reader.GetString(fAnalytic1CaptionOrdinal)
                End If
                If mByAnalytic2Rem Then
                    .Analytic2Code = reader.GetString(fAnalytic2CodeOrdinal)
                    .Analytic2Caption = reader.GetString(fAnalytic2CaptionOrdinal)
                End If
                .CurrCode = reader.GetString(fCurrCodeOrdinal)
                [Rem] = reader.GetDecimal(fCurrRemOrdinal)
                ' RemDb and RemCr serve as outputs for both splits, so each pair is copied into
                ' the row before the next SplitRem call reuses them.
                BOS.CS.SplitRem([Rem], RemDb, RemCr, .Type)
                .CurrRemDb = RemDb
                .CurrRemCr = RemCr

                [Rem] = reader.GetDecimal(fNCCRemOrdinal)
                BOS.CS.SplitRem([Rem], RemDb, RemCr, .Type)
                .NCCRemDb = RemDb
                .NCCRemCr = RemCr

                End With
            AddRow(WorkRow)
            End Sub

        ''' <summary>
        ''' For each row, GetRemByPartAndAnalytics receives the account, partner, analytic codes,
        ''' currency and Date and fills CurrRem and NCCRem, which are split again by account type; a
        ''' row built with an analytic flag off passes that code as an empty string.
        ''' </summary>
        Protected Overrides Sub AfterFillRows(callback As Core.RowProcessedCallback)
            Dim RemDb As Decimal
            Dim RemCr As Decimal
            Dim NCCRem As Decimal, CurrRem As Decimal
            For Each r As AccRemByAnalyticsRow In Rows
                BOS.CS.GetRemByPartAndAnalytics(r.SyntAcc, r.PartID, r.Analytic1Code, r.Analytic2Code, r.CurrCode, [Date], CurrRem, NCCRem)
                BOS.CS.SplitRem(CurrRem, RemDb, RemCr, r.Type)
                r.CurrRemDb = RemDb
                r.CurrRemCr = RemCr
                BOS.CS.SplitRem(NCCRem, RemDb, RemCr, r.Type)
                r.NCCRemDb = RemDb
                r.NCCRemCr = RemCr
            Next
            End Sub
        End Class

    ''' <summary>
    ''' One report line; string properties start empty so analytics the provider skips stay empty,
    ''' and both the currency and NCC balances are kept as debit and credit pairs.
    ''' </summary>
    Public Class AccRemByAnalyticsRow

        Public Property PartID As Integer
        Public Property PartCode As String = ""
        Public Property PartCaption As String = ""
        Public Property Analytic1Code As String = ""
        Public Property Analytic1Caption As String = ""
        Public Property Analytic2Code As String = ""
        Public Property Analytic2Caption As String = ""
        Public Property PartGroup As String = ""
        Public Property SyntAcc As String = ""
        Public Property AccCaption As String = ""
        Public Property CurrCode As String = ""
        Public Property Ident As Boolean
        Public Property Analytic1 As Boolean
        Public Property Analytic2 As Boolean
        Public Property Type As String = ""
        Public Property CurrRemDb As Decimal
        Public Property CurrRemCr As Decimal
        Public Property NCCRemDb As Decimal
        Public Property NCCRemCr As Decimal

        End Class

End Namespace
