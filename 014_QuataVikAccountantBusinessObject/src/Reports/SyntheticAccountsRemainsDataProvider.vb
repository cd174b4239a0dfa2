' Builds a balance report on synthetic accounts as of a date, optionally broken down by partner
' and two analytic groups, filtered by currency, and shown flat or as a tree. MakeSQLCommand
' reloads the caches, sets bForOneAcc and picks the query, and BeforeFillRows resolves the column
' ordinals that match that query's shape. ProcessDataReaderRow turns each record into an
' AccRemainRow and either emits it at once or buffers it in COA_Rows. AfterFillRows then rolls
' parent totals up through CalcParentTotals and emits the buffered rows with tree keys, or, in
' single-account mode, queries balances per account and currency. The flags, ordinals, COA_Rows
' and the m* match fields are shared instance state, so MakeSQLCommand and BeforeFillRows must run
' before any row is processed.
Imports QuataVik.Core
Imports System.Data.SqlClient
Imports QuataVik.Accountant.BusinessObjects.Directories
Namespace Reports

    Public Class SyntheticAccountsRemainsDataProvider
        Inherits DataProviderBase(Of DataRow, BusinessObjectsServer)

        <DataProviderParameterAttribute("Date")> _
        Public Property [Date]() As Date

        ''' <summary>
        ''' An empty or whitespace code turns off single-account mode. A non-empty code is passed to
        ''' every query variant.
        ''' </summary>
        <DataProviderParameterAttribute("AccountCode")> _
        Public Property AccountCode() As String = ""

        <DataProviderParameterAttribute("CurrCode")> _
        Public Property CurrCode() As String = ""

        ''' <summary>
        ''' Several branches compare this to "1". When it is "1" and CurrCode is empty, the currency
        ''' column is neither read nor split per currency.
        ''' </summary>
        <DataProviderParameterAttribute("ReportCurrTypes")> _
        Public Property ReportCurrTypes() As String = ""

        <DataProviderParameterAttribute("SyntAccBalanceTypes")> _
        Public Property SyntAccBalanceTypes() As String = ""

        <DataProviderParameterAttribute("ShowLastLevel")> _
        Public Property ShowLastLevel() As Boolean

        <DataProviderParameterAttribute("ShowPartners")> _
        Public Property ShowPartners() As Boolean

        <DataProviderParameterAttribute("ShowAnalytics1")> _
        Public Property ShowAnalytics1() As Boolean

        <DataProviderParameterAttribute("ShowAnalytics2")> _
        Public Property ShowAnalytics2() As Boolean

        <DataProviderParameterAttribute("ShowNullRows")> _
        Public Property ShowNullRows() As Boolean

        ''' <summary>
        ''' Switches the query to the tree variant. It also makes rows carry tree keys in
        ''' AccCodeForTree and Parent instead of captions from the partner and analytic columns.
        ''' </summary>
        <DataProviderParameterAttribute("ShowAsTree")> _
        Public Property ShowAsTree() As Boolean

        Public Sub New(ByVal BOS As BusinessObjectsServer)
            MyBase.New(BOS)
            ' Row properties are described by the nested DataRow type, so both AccRemainRow and
            ' plain DataRow instances share this schema.
            Schema = New MetaData.ExtendableRowSchema(GetType(DataRow))
        End Sub

        Protected Overrides Function MakeSQLCommand() As SqlCommand
            ' Reloaded here so that the partner, account and analytic lookups made later while
            ' rows are processed see current cache contents.
            BOS.Cache.Partners.ReloadIfNecessary()
            BOS.Cache.Accounts.ReloadIfNecessary()
            BOS.Cache.AnalyticGroup1.ReloadIfNecessary()
            BOS.Cache.AnalyticGroup2.ReloadIfNecessary()
            ' Reset on every call because BeforeFillRows, ProcessDataReaderRow and AfterFillRows
            ' all branch on this flag.
            bForOneAcc = False
            If Not String.IsNullOrWhiteSpace(AccountCode) Then
                Dim AccRow As AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(AccountCode, False)
                If AccRow IsNot Nothing Then
                    If AccRow.Leaf Then
                        ' AndAlso binds tighter than OrElse. The test reads "no breakdown
                        ' requested" or "the leaf account carries no partner or analytic flags".
                        ' Either way, a single leaf account needs no partner or analytic rows.
                        If Not ShowPartners AndAlso Not ShowAnalytics1 AndAlso Not ShowAnalytics2 OrElse
                            (Not AccRow.Ident AndAlso Not AccRow.Analytic1 AndAlso Not AccRow.Analytic2) Then
                            bForOneAcc = True
                        End If
                    End If
                End If
            End If
            ' Single-account mode takes only the chart rows and fetches balances later, one
            ' account and currency at a time. Every other mode gets balances from one of three
            ' queries.
            If Not bForOneAcc Then
                If Not ShowAsTree Then
                    If Not ShowPartners AndAlso Not ShowAnalytics1 AndAlso Not ShowAnalytics2 Then
                        ' This flat query has no partner or analytic columns. In that case
                        ' BeforeFillRows skips those ordinals.
                        Return BOS.CS.NewGetOnlyAccRemRows(AccountCode, SyntAccBalanceTypes, [Date], CurrCode, ReportCurrTypes, ShowLastLevel, ShowNullRows)
                    Else
                        Return BOS.CS.NewGetAccRemRowsByPartAndAnalytics(AccountCode, SyntAccBalanceTypes, [Date], CurrCode, ReportCurrTypes, ShowLastLevel, ShowPartners, ShowAnalytics1, ShowAnalytics2, ShowNullRows)
                    End If
                Else
                    Return BOS.CS.NewGetAccRemForTreeView(AccountCode, SyntAccBalanceTypes, [Date], CurrCode, ReportCurrTypes, ShowPartners, ShowAnalytics1, ShowAnalytics2, ShowNullRows)
                End If
            Else
                Return BOS.CS.NewGetCOARowsForRems(AccountCode, SyntAccBalanceTypes)
            End If
        End Function

        ''' <summary>
        ''' Column positions resolved once per fill in BeforeFillRows and read for every record in
        ''' ProcessDataReaderRow. Ordinals that the chosen query does not return stay unset and must
        ''' not be read.
        ''' </summary>
        Private fAccOrdinal, fParentOrdinal, fCaptionOrdinal, fOffBalanceOrdinal, fAccTypeOrdinal, fAccLeafOrdinal, fIdentOrdinal, fAnalytic1Ordinal, _
        fAnalytic2Ordinal, fPathOrdinal, fCurrenciesOrdinal As Integer
        Private fPartIDOrdinal, fPartCodeOrdinal, fPartCaptionOrdinal, fAnalytic1CodeOrdinal, fAnalytic1CaptionOrdinal, _
        fAnalytic2CodeOrdinal, fAnalytic2CaptionOrdinal, fCurOrdinal, fRemOrdinal, fCurRemOrdinal, fInitRemOrdinal, _
        fInitCurRemOrdinal, fRowTypeOrdinal As Integer
        ''' <summary>
        ''' Plain Decimal targets for SplitRem's currency split. Their values are copied to the
        ''' nullable RemDbCurr and RemCrCurr afterwards.
        ''' </summary>
        Private EndRemDbCurr, EndRemCrCurr As Decimal
        ''' <summary>
        ''' Buffer of processed rows. Rows wait here whenever totals, tree keys or per-currency
        ''' balances are worked out after reading ends.
        ''' </summary>
        Private COA_Rows As List(Of AccRemainRow)
        ''' <summary>
        ''' Not read or written anywhere in this class.
        ''' </summary>
        Private AccRest_Rows As List(Of DataRow)
        Protected Overrides Sub BeforeFillRows(ByVal reader As SqlClient.SqlDataReader)
            With reader
                ' fACC, fCAPTION, fTYPE, fLEAF, fIDENT, fANALYTIC1, fANALYTIC2
                '     0,        1,     2,     3     4,          5,         6
                '        0,        1,     2,     3,        4,          5,         6,      7,       8,      9,        , 10, 11
                ' fACC, fPARTID, fPARTCODE, fCAPTION, fTYPE, fLEAF, fIDENT, fANALYTIC1, fANALYTIC2, fPARTCAPTION, fCUR, fREM, fCURREM 
                fAccOrdinal = .GetOrdinal("fACC")
                ' These account columns are common to every query shape, so they are resolved
                ' unconditionally.
                fCaptionOrdinal = .GetOrdinal("fCAPTION")
                fAccTypeOrdinal = .GetOrdinal("fTYPE")
                fAccLeafOrdinal = .GetOrdinal("fLEAF")
                fIdentOrdinal = .GetOrdinal("fIDENT")
                fOffBalanceOrdinal = .GetOrdinal("fOFFBALANCE")
                ' The single-account query returns the analytic flags under these names. The
                ' balance queries return them as BYAN1 and BYAN2, because there fANALYTIC1 and
                ' fANALYTIC2 hold the analytic codes.
                If bForOneAcc Then
                    fAnalytic1Ordinal = .GetOrdinal("fANALYTIC1")
                    fAnalytic2Ordinal = .GetOrdinal("fANALYTIC2")
                Else
                    ' The currency column is expected only when a currency filter is set or a
                    ' per-currency report type is asked for. This mirrors the condition
                    ' ProcessDataReaderRow uses before reading it.
                    If Not String.IsNullOrWhiteSpace(CurrCode) OrElse ReportCurrTypes <> "1" Then
                        fCurOrdinal = .GetOrdinal("fCUR")
                    End If
                    If ShowPartners Then
                        fPartIDOrdinal = .GetOrdinal("fPARTID")
                        fPartCodeOrdinal = .GetOrdinal("fPARTCODE")
                        ' The tree query returns no partner caption. In tree mode,
                        ' ProcessDataReaderRow copies the account caption instead.
                        If Not ShowAsTree Then
                            fPartCaptionOrdinal = .GetOrdinal("fPARTCAPTION")
                        End If
                    End If
                    If ShowAnalytics1 Then
                        fAnalytic1CodeOrdinal = .GetOrdinal("fANALYTIC1")
                        If Not ShowAsTree Then
                            fAnalytic1CaptionOrdinal = .GetOrdinal("fANALYTIC1CAPTION")
                        End If
                    End If
                    If ShowAnalytics2 Then
                        fAnalytic2CodeOrdinal = .GetOrdinal("fANALYTIC2")
                        If Not ShowAsTree Then
                            fAnalytic2CaptionOrdinal = .GetOrdinal("fANALYTIC2CAPTION")
                        End If
                    End If
                    ' Path and parent code are needed only when the hierarchy is kept.
                    ' CalcParentTotals derives each row's level from fPATH.
                    If Not ShowLastLevel Then
                        fPathOrdinal = .GetOrdinal("fPATH")
                        fParentOrdinal = .GetOrdinal("fPARENT")
                    End If
                    fAnalytic1Ordinal = .GetOrdinal("BYAN1")
                    fAnalytic2Ordinal = .GetOrdinal("BYAN2")
                    fRemOrdinal = .GetOrdinal("fREM")
                    fCurRemOrdinal = .GetOrdinal("fCURREM")
                    fInitRemOrdinal = .GetOrdinal("fINITREM")
                    fInitCurRemOrdinal = .GetOrdinal("fINITCURREM")
                    ' Only the tree query labels each record's kind. ProcessDataReaderRow maps the
                    ' values to the PartnerRow and analytic row flags.
                    If ShowAsTree Then
                        fRowTypeOrdinal = .GetOrdinal("fROWTYPE")
                    End If
                End If
            End With
            ' Recreated on each fill so that rows from an earlier run never leak into the totals.
            COA_Rows = New List(Of AccRemainRow)
        End Sub

        ''' <summary>
        ''' Buffered row used before output. Skip marks rows that the currency filter or the child
        ''' scan would hide.
        ''' </summary>
        Private Class AccRemainRow
            Inherits DataRow
            '¿ÕßäëòòùðâðÜòðØôôðîÚêîÒæøÀ²ôæÆêôîÚæîðÌêìæÌêìòæîðù²ðÜ²ðæ²ØÆîêÜ
            Public AccCodeForRem As String = ""
            Public Skip As Boolean = False
            '²æëäÜéùòâìðîöìôÜòðØôìò²ðîÚêîÒæøÀ²ôîÎ²ìæÆêôîÚæîðÌêìæÌêìòæîðùðìÌâêØð

            Public Sub New(ByVal schema As MetaData.ExtendableRowSchema)
                MyBase.New(schema)
                ' New buffered rows start as leaves until the Leaf column from the reader
                ' overwrites the value.
                Leaf = True
            End Sub
        End Class

        ''' <summary>
        ''' Per-level accumulator. CalcParentTotals adds child balances here until the parent row at
        ''' that level takes and resets them.
        ''' </summary>
        Public Class ParentAccSumsRow
            '¿
            Public SummDBCurr As Decimal = 0
            Public SummDBNCC As Decimal = 0
            Public SummCRCurr As Decimal = 0
            Public SummCRNCC As Decimal = 0
            '²
        End Class

        ''' <summary>
        ''' Per-level flag in CalcParentTotals. It is True once some row at that level has passed
        ''' the currency filter.
        ''' </summary>
        Public Class ArrNotSkipRow
            '¿
            Public Skip As Boolean
            '²
        End Class

        ''' <summary>
        ''' Output row type that the report schema is built from. Besides balances it carries flags,
        ''' breakdown codes, tree keys and the cache rows resolved for partner and analytics.
        ''' </summary>
        Public Class DataRow
            Inherits ExtendableRow
            Public Sub New(ByVal schema As MetaData.ExtendableRowSchema)
                MyBase.New(schema)
            End Sub
            '¿ÕßðÌîêæðîÚêîÒæøÀ²ôîöê²ôîðàîÚæòðîÚêîÒæøÀ²ôæÆêôîÚæîðÌêìØðÜòðîÎ²ìæÆêôîÚæîðÌêìæÌêìòæîðùðàîÚðâÚòìÆ²ìîÚêîÒæøÀ²ôæÆêôîÚæîØÀæìÜ²âêôð
            Public Property AccCode() As String = ""
            Public Property CurrCode() As String = ""
            Public Property Caption() As String = ""
            Public Property RemDbCurr As System.Nullable(Of Decimal)
            Public Property RemCrCurr As System.Nullable(Of Decimal)
            Public Property RemDbNCC() As Decimal
            Public Property RemCrNCC() As Decimal
            Public Property OffBalance() As Boolean
            Public Property AccType() As String = ""
            Public Property Leaf() As Boolean
            Public Property Ident() As Boolean
            Public Property Analytic1() As Boolean
            Public Property Analytic2() As Boolean
            Public Property Path() As String = ""
            Public Property CurrString() As String = ""
            Public Property Parent() As String = ""
            '²æ
            Public Property PartnerRow() As Boolean = False
            ''' <summary>
            ''' Stays -1 when the record has no partner ID, which marks a row without a partner.
            ''' </summary>
            Public Property PartID() As Integer = -1
            Public Property PartCode() As String = ""
            Public Property PartCaption() As String = ""
            Public Property Analytic1Row() As Boolean = False
            Public Property Analytic1Code() As String = ""
            Public Property Analytic1Caption() As String = ""
            Public Property Analytic2Row() As Boolean = False
            Public Property Analytic2Code() As String = ""
            Public Property Analytic2Caption() As String = ""
            ''' <summary>
            ''' Holds the indented display code from CalcParentTotals. AfterFillRows later reuses it
            ''' as the "!"-joined tree key.
            ''' </summary>
            Public Property AccCodeForTree() As String = ""
            '¿ÕßðÌîêæðîÚêîÒæøÀ²Àðæîðåæ²È²øÂìòÜéìâÆæãêøð²ðæîÚêÒÐîÚêîÒæøÀ²ô
            Public Property Partner() As PartnersCacheRow
            Public Property AnalyticGroup1() As AnalyticGroup1CacheRow
            Public Property AnalyticGroup2() As AnalyticGroup2CacheRow
            '²æ Ù²êðìêÌòðÆìÚîâòôÂêâðîÎ²ìæÆêôîÚêîÒæøÀ²ôîÀàòâêÜìî
            Public Property DatabaseName() As String = String.Empty

            ' Ä²ÜæêÔðÊêô ðéÆòìÔæð âôæ ôÔæÀðéàâêÈðàðòÎ²ìæ îÐðÜòÀãêøÖÐðæÆêôîÚæîÚ²ðæîÚêÒæøÀ²è.
            Public Overrides Function ReferenceValue(ByVal Name As String, ByVal Source As String) As Object
                ' Reference values resolve only through the partner cache row; Name is not used. A
                ' row without a partner yields Nothing.
                If Partner IsNot Nothing Then
                    Return Partner.GetReferenceValue(Source)
                End If
                Return Nothing
            End Function
        End Class

        ''' <summary>
        ''' Match keys copied from the row under test just before List.FindIndex runs.
        ''' FindRowInListBySyntAcc reads them because a predicate takes only the candidate row.
        ''' </summary>
        Dim mAccCode, mPartCode, mCurrCode, mAn1Code As String
        Dim mPartnerRow, mAn1Row, mAn2Row, mLeaf, bForOneAcc As Boolean
        Protected Overrides Sub ProcessDataReaderRow(ByVal reader As System.Data.SqlClient.SqlDataReader)
            ' Balance parts start at zero so that a NULL column counts as a zero balance.
            Dim row As New AccRemainRow(Schema)
            ' ¿ܽæìðàÞöìðÊÆ²ð
            Dim RemDb, RemCr, InitRemDb, InitRemCr As Decimal
            RemDb = 0
            RemCr = 0
            InitRemDb = 0
            InitRemCr = 0
            '²æìôæÔøìðâôæàÌê桲

            With row
                .AccCode = reader.GetString(fAccOrdinal)
                .Caption = reader.GetString(fCaptionOrdinal)
                .AccType = reader.GetString(fAccTypeOrdinal)
                .Leaf = reader.GetBoolean(fAccLeafOrdinal)
                .Ident = reader.GetBoolean(fIdentOrdinal)
                .OffBalance = reader.GetBoolean(fOffBalanceOrdinal)
                .Analytic1 = reader.GetBoolean(fAnalytic1Ordinal)
                .Analytic2 = reader.GetBoolean(fAnalytic2Ordinal)
                ' Stamped on every row, including those buffered for single-account mode.
                .DatabaseName = BOS.DatabaseName
                ' In single-account mode, only the chart attributes are kept here. Balances are
                ' fetched per account in AfterFillRows.
                If bForOneAcc Then
                    COA_Rows.Add(row)
                Else
                    If Not String.IsNullOrWhiteSpace(CurrCode) OrElse ReportCurrTypes <> "1" AndAlso Not reader.IsDBNull(fCurOrdinal) Then
                        .CurrCode = reader.GetString(fCurOrdinal)
                    End If
                    ' The path and parent code exist only when the hierarchy query ran. In
                    ' last-level mode Path stays empty.
                    If Not ShowLastLevel Then
                        .Path = reader.GetString(fPathOrdinal)
                        .Parent = reader.GetString(fParentOrdinal)
                    End If
                    ' ¿ܽæÔøìðâôæàÜéÒò²äÚ²ðæîÚêîÒæøÀ²ô
                    If ShowPartners AndAlso Not reader.IsDBNull(fPartIDOrdinal) Then
                        .PartID = reader.GetInt32(fPartIDOrdinal)
                        .PartCode = reader.GetString(fPartCodeOrdinal)
                        If Not ShowAsTree Then
                            .PartCaption = reader.GetString(fPartCaptionOrdinal)
                        Else
                            .PartCaption = .Caption
                        End If
                        ' Looked up without the cache's second option, which is False here.
                        ' Partner then feeds ReferenceValue for report references.
                        .Partner = BOS.Cache.Partners.GetPartnerByCode(.PartCode, False)
                    End If
                    ' The same pattern applies to analytic group 1: the code comes from
                    ' fANALYTIC1, the caption from the record or, in tree mode, from the account
                    ' caption.
                    If ShowAnalytics1 AndAlso Not reader.IsDBNull(fAnalytic1CodeOrdinal) Then
                        .Analytic1Code = reader.GetString(fAnalytic1CodeOrdinal)
                        If Not ShowAsTree Then
                            .Analytic1Caption = reader.GetString(fAnalytic1CaptionOrdinal)
                        Else
                            .Analytic1Caption = .Caption
                        End If
                        .AnalyticGroup1 = BOS.Cache.AnalyticGroup1.GetAnalyticGroup1ByCode(.Analytic1Code, False)
                    End If
                    If ShowAnalytics2 AndAlso Not reader.IsDBNull(fAnalytic2CodeOrdinal) Then
                        .Analytic2Code = reader.GetString(fAnalytic2CodeOrdinal)
                        If Not ShowAsTree Then
                            .Analytic2Caption = reader.GetString(fAnalytic2CaptionOrdinal)
                        Else
                            .Analytic2Caption = .Caption
                        End If
                        .AnalyticGroup2 = BOS.Cache.AnalyticGroup2.GetAnalyticGroup2ByCode(.Analytic2Code, False)
                    End If
                    ' Any NULL balance column leaves its zero in place. For example, a NULL
                    ' fINITREM with fREM 40 gives a net of -40 for the split.
                    If Not reader.IsDBNull(fRemOrdinal) Then RemDb = reader.GetDecimal(fRemOrdinal)
                    If Not reader.IsDBNull(fCurRemOrdinal) Then RemCr = reader.GetDecimal(fCurRemOrdinal)
                    If Not reader.IsDBNull(fInitRemOrdinal) Then InitRemDb = reader.GetDecimal(fInitRemOrdinal)
                    If Not reader.IsDBNull(fInitCurRemOrdinal) Then InitRemCr = reader.GetDecimal(fInitCurRemOrdinal)

                    '¿ÕßÜÞêÎ²ðìÀòôæðÚè桲   
                    If .Leaf Then
                        .RemDbNCC = 0
                        .RemDbCurr = 0
                        .RemCrNCC = 0
                        .RemCrCurr = 0
                    End If

                    ' The net amount, fINITREM minus fREM, goes to SplitRem with the account type,
                    ' with the national-currency debit and credit fields as its output targets.
                    BOS.CS.SplitRem(InitRemDb - RemDb, .RemDbNCC, .RemCrNCC, .AccType)

                    ' The currency pair uses fINITCURREM minus fCURREM. It goes through the
                    ' Decimal fields because the row properties are nullable.
                    BOS.CS.SplitRem(InitRemCr - RemCr, EndRemDbCurr, EndRemCrCurr, .AccType)
                    .RemDbCurr = EndRemDbCurr
                    .RemCrCurr = EndRemCrCurr

                    If ShowAsTree Then
                        ' Values other than 2, 3 and 4 leave all three row-kind flags False, and
                        ' the row is treated as an account row.
                        Select Case reader.GetString(fRowTypeOrdinal)
                            Case "2"
                                .PartnerRow = True
                            Case "3"
                                .Analytic1Row = True
                            Case "4"
                                .Analytic2Row = True
                        End Select
                    End If


                    ' The flat last-level report needs no roll-up. Rows are emitted at once, and
                    ' all-zero rows are dropped unless ShowNullRows is set.
                    If ShowLastLevel AndAlso Not ShowAsTree Then
                        If Not ShowNullRows Then
                            If row.RemDbNCC = 0 AndAlso row.RemDbCurr.GetValueOrDefault() = 0 AndAlso row.RemCrNCC = 0 AndAlso row.RemCrCurr.GetValueOrDefault() = 0 Then
                                Return
                            End If
                        End If
                        Me.AddRow(row)
                    Else
                        COA_Rows.Add(row)
                    End If
                End If
            End With

        End Sub

        '¿ÕßðÔòêÚòìôðòðÆèàâæîðìÆâêÈÚòÀ×÷ñø 
        ' Í=RemDbCur-RemCrCur - Âæîô²ðÀîÚìòðÆÚòòÆèàâæêïîÐÂ²è Ì - ðÜòðîÎ²ìæ øÞÆõæðãÚ²øÜÀ³çôðèàâæêôêìæÚò²ÌÀòÜòîìôêîôôæÆâêïÆæÚ²ðæîÚêîÒæøÀ²ô
        '²æÀäðéàÜÆò²ìøîÚêîÒæøÀ²ôïÆàíôòíôÆò²ÌÀòÜòîìôÚæüøÒæî¿ÒøìôæØîÐÂæã

        '²ðROOT ðÜôêàðòô ðÜòðîÎ²ìæÚ²ìðÆÚòðêÀÀðÚ²ðæîÚêîÒæøÀ²ôòÂ, Âò âìãÚò²ìæòÀàð
        '²ôòðôòòÀîâ

        Private Sub CalcParentTotals()

            ' Level is taken from the count of "!" separators in Path. "10!101!1011" gives level
            ' 2, and an empty path gives level 0.
            Dim Level As Integer
            ' PointAR(n) collects the balances of level n+1 rows for the level n parent that
            ' follows them. The list grows to the deepest level seen.
            Dim PointAR As New List(Of ParentAccSumsRow)
            Dim ParAccSumsAR As ParentAccSumsRow
            Dim ArrNotSkipListRow As ArrNotSkipRow
            Dim AddNotSkipList As New List(Of ArrNotSkipRow)
            ' Totals are correct only if each parent comes after all of its descendants in
            ' COA_Rows. Each parent takes the sums collected from the rows before it.
            For Each Row As AccRemainRow In COA_Rows
                '¿ÕßôÔÐ²ÈðÒòìô ðÀÈðîòí
                ' îÐÂè²ÊÊðîÎ²ìæÚ²ìðÆÚòàâðÞôæ²Ü$Üæîÿ¿ò¿Ü²ÂòôÐåÆ$æòåôæòô²©÷ñìòÆñü0Üö÷õôðý÷²ü2ÜÚû!Ò²ô¿©À4½
                Level = UBound(Split(Row.Path.Trim, "!"))
                'Åô ûÀö²ðÐø»æÈãõáàä°äîê»þ÷_«ð×¾í0δyè<¢
                If PointAR.Count - 1 < Level Then
                    ' Both lists grow together so that indexes Level and Level-1 are always valid.
                    ' A row at level 3 after only level 1 rows adds entries 2 and 3.
                    For i As Integer = PointAR.Count To Level
                        '¿
                        ParAccSumsAR = New ParentAccSumsRow
                        PointAR.Add(ParAccSumsAR)
                        '²
                        '¿
                        ArrNotSkipListRow = New ArrNotSkipRow
                        AddNotSkipList.Add(ArrNotSkipListRow)
                        '²
                    Next
                End If
                '¿Õßä¿æàÿøæš ÜÂæêèàêôêìæÚ²ìðÆÚòàâð
                If Row.Leaf Then
                    '¿Õß¿ÚòêÈæðîÚöæÐðàÀòÜéìâÆæãêøð²õôäìÀæîðù桲
                    If String.IsNullOrWhiteSpace(CurrCode) Then
                        ' With no report currency, no leaf is hidden. With one, a leaf is hidden
                        ' when its currency differs, with both sides trimmed.
                        Row.Skip = False
                    Else
                        Row.Skip = CurrCode.Trim <> Row.CurrCode.Trim
                    End If

                    '²øôÀäÑéùÂîìÜôîÚêîÒæøÀ²è
                    Row.RemDbCurr = Row.RemDbCurr.Value
                    Row.RemCrCurr = Row.RemCrCurr.Value


                    If Not ShowAsTree Then
                        '¿Õßä, ÕùèôâÂæîôæÿ²°ÚÊÕñôÞÀðôìîÐâ°åæîÐÐÀôÌÀòÜòêôðèøðÆíô îÐÂè²ÊÊðîÎ²ìæÀäÌðòôæÐúÂæîÚúÀÀð²
                        If Level <> 0 Then
                            AddNotSkipList(Level).Skip = AddNotSkipList(Level).Skip OrElse Not Row.Skip
                            PointAR(Level - 1).SummDBNCC = PointAR(Level - 1).SummDBNCC + Row.RemDbNCC
                            PointAR(Level - 1).SummDBCurr = PointAR(Level - 1).SummDBCurr + Row.RemDbCurr.Value
                            PointAR(Level - 1).SummCRNCC = PointAR(Level - 1).SummCRNCC + Row.RemCrNCC
                            PointAR(Level - 1).SummCRCurr = PointAR(Level - 1).SummCRCurr + Row.RemCrCurr.Value
                        End If
                    Else
                        ' In tree mode, rows carrying a partner, analytic-1 or analytic-2 code are
                        ' left out of the parent sums. Only rows with none of these codes feed them.
                        If Level <> 0 AndAlso String.IsNullOrWhiteSpace(Row.PartCode) AndAlso String.IsNullOrWhiteSpace(Row.Analytic1Code) AndAlso String.IsNullOrWhiteSpace(Row.Analytic2Code) Then
                            AddNotSkipList(Level).Skip = AddNotSkipList(Level).Skip OrElse Not Row.Skip
                            PointAR(Level - 1).SummDBNCC = PointAR(Level - 1).SummDBNCC + Row.RemDbNCC
                            PointAR(Level - 1).SummDBCurr = PointAR(Level - 1).SummDBCurr + Row.RemDbCurr.Value
                            PointAR(Level - 1).SummCRNCC = PointAR(Level - 1).SummCRNCC + Row.RemCrNCC
                            PointAR(Level - 1).SummCRCurr = PointAR(Level - 1).SummCRCurr + Row.RemCrCurr.Value
                        End If
                    End If
                    ' The display code is indented two spaces per level, and breakdown rows are
                    ' indented further. A partner row at level 1 with code P7 becomes four spaces
                    ' followed by P7.
                    If Row.PartnerRow Then
                        Row.AccCodeForTree = Space(2 * Level + 2) & Row.PartCode
                    ElseIf Row.Analytic1Row Then
                        If String.IsNullOrWhiteSpace(Row.PartCode) Then
                            Row.AccCodeForTree = Space(2 * Level + 2)
                        Else
                            Row.AccCodeForTree = Space(2 * Level + 4)
                        End If

                        Row.AccCodeForTree += Row.Analytic1Code
                    ElseIf Row.Analytic2Row Then
                        ' Analytic 2 rows are indented one step deeper for each of the partner and
                        ' analytic 1 codes present. With both present at level 1, there are eight
                        ' spaces before the code.
                        If String.IsNullOrWhiteSpace(Row.PartCode) AndAlso String.IsNullOrWhiteSpace(Row.Analytic1Code) Then
                            Row.AccCodeForTree = Space(2 * Level + 2)
                        ElseIf Not String.IsNullOrWhiteSpace(Row.PartCode) AndAlso Not String.IsNullOrWhiteSpace(Row.Analytic1Code) Then
                            Row.AccCodeForTree = Space(2 * Level + 6)
                        Else
                            Row.AccCodeForTree = Space(2 * Level + 4)
                        End If
                        Row.AccCodeForTree += Row.Analytic2Code
                    Else
                        Row.AccCodeForTree = Space(2 * Level) & Row.AccCode
                    End If

                Else
                    '¿Õßä÷øñø¿ÐíêàÆû¿øÆíêêàÀìæ»»ô
                    If String.IsNullOrWhiteSpace(CurrCode) Then
                        Row.Skip = False
                    Else
                        ' A parent is hidden when no row one level below passed the currency
                        ' filter. With no deeper level recorded yet, it is hidden outright.
                        If AddNotSkipList.Count - 1 > Level Then
                            Row.Skip = Not AddNotSkipList(Level + 1).Skip
                        ElseIf AddNotSkipList.Count - 1 = Level Then
                            Row.Skip = True
                        End If
                    End If
                    '²
                    Row.RemDbCurr = PointAR(Level).SummDBCurr
                    Row.RemDbNCC = PointAR(Level).SummDBNCC
                    Row.RemCrCurr = PointAR(Level).SummCRCurr
                    Row.RemCrNCC = PointAR(Level).SummCRNCC
                    ' Cleared so that the next parent at this level starts from zero and does not
                    ' inherit its sibling's children.
                    PointAR(Level).SummDBNCC = 0
                    PointAR(Level).SummDBCurr = 0
                    PointAR(Level).SummCRNCC = 0
                    PointAR(Level).SummCRCurr = 0
                    '¿ÕßãêõÚæøðÆðêôÀîÐ𲵯²ðîÚêîÒæøÀ²ôîÀÂæðÆàÜÚêÒðòô¿Ó.
                    If AddNotSkipList.Count - 1 > Level Then
                        AddNotSkipList(Level).Skip = AddNotSkipList(Level).Skip OrElse AddNotSkipList(Level + 1).Skip
                    End If
                    If Level + 1 <= AddNotSkipList.Count - 1 Then
                        AddNotSkipList(Level + 1).Skip = False
                    End If
                    '² 
                    If Level > 0 Then
                        PointAR(Level - 1).SummDBNCC = PointAR(Level - 1).SummDBNCC + Row.RemDbNCC
                        PointAR(Level - 1).SummCRNCC = PointAR(Level - 1).SummCRNCC + Row.RemCrNCC
                        PointAR(Level - 1).SummDBCurr = PointAR(Level - 1).SummDBCurr + Row.RemDbCurr.Value
                        PointAR(Level - 1).SummCRCurr = PointAR(Level - 1).SummCRCurr + Row.RemCrCurr.Value
                    End If
                    Row.AccCodeForTree = Space(2 * Level) & Row.AccCode
                End If
            Next
        End Sub

        Private Function FindRowInListBySyntAcc(ByVal xRow As AccRemainRow) As Boolean
            ' Nullable because the currency amounts are nullable. The predicate needs a non-zero
            ' balance in the candidate, in addition to key equality.
            Dim HasRem As Boolean? = xRow.RemCrCurr <> 0 OrElse xRow.RemCrNCC <> 0 OrElse xRow.RemDbCurr <> 0 OrElse xRow.RemDbNCC <> 0
            ' Analytic 2 rows always match. AfterFillRows does not search for them.
            If Not mAn2Row Then
                If String.IsNullOrWhiteSpace(mCurrCode) Then
                    If mAn1Row Then
                        Return CBool(xRow.AccCode = mAccCode AndAlso xRow.PartCode = mPartCode AndAlso xRow.Analytic1Code = mAn1Code AndAlso HasRem)
                    ElseIf mPartnerRow Then
                        Return CBool(xRow.AccCode = mAccCode AndAlso xRow.PartCode = mPartCode AndAlso HasRem)
                    ElseIf mLeaf Then
                        Return CBool(xRow.AccCode = mAccCode AndAlso HasRem)
                    Else
                        ' For an aggregate account, the candidate must be a direct child, so its
                        ' Parent equals the account code.
                        Return CBool(xRow.Parent = mAccCode AndAlso HasRem)
                    End If
                ElseIf mAn1Row Then
                    ' With a currency on the row under test, each key comparison also requires the
                    ' same currency code.
                    Return CBool(xRow.AccCode = mAccCode AndAlso xRow.PartCode = mPartCode AndAlso xRow.Analytic1Code = mAn1Code AndAlso xRow.CurrCode = mCurrCode AndAlso HasRem)
                ElseIf mPartnerRow Then
                    Return CBool(xRow.AccCode = mAccCode AndAlso xRow.PartCode = mPartCode AndAlso xRow.CurrCode = mCurrCode AndAlso HasRem)
                ElseIf mLeaf Then
                    Return CBool(xRow.AccCode = mAccCode AndAlso xRow.CurrCode = mCurrCode AndAlso HasRem)
                Else
                    Return CBool(xRow.Parent = mAccCode AndAlso xRow.CurrCode = mCurrCode AndAlso HasRem)
                End If
            Else
                Return True
            End If
        End Function

        '²


        Protected Overrides Sub AfterFillRows(ByVal callback As RowProcessedCallback)
            Dim COA_Row As AccRemainRow
            Dim Skip As Boolean
            ' Replaced by a new instance before each use in single-account mode, so every emitted
            ' row is a distinct object.
            Dim RowCOA = New DataRow(Schema)
            Dim RemDB, RemCR, InitRemDb, InitRemCr As Decimal
            Dim OrderCurStr As String = ""
            Dim GroupCode As String
            Dim j As Integer


            '************************************************************************

            If Not bForOneAcc Then
                ' The flat last-level report was already emitted in ProcessDataReaderRow, so this
                ' block runs only for hierarchical or tree output.
                If Not ShowLastLevel OrElse ShowAsTree Then

                    Call CalcParentTotals()


                    ' The walk is reversed because CalcParentTotals needs children before parents.
                    ' Output therefore shows each total before the rows summed into it.
                    For j = COA_Rows.Count - 1 To 0 Step -1
                        COA_Row = COA_Rows(j)
                        With COA_Row
                            If Not ShowNullRows Then
                                ' Without ShowNullRows, only all-zero rows are candidates for
                                ' hiding. With it, the currency-filter flag from CalcParentTotals
                                ' decides.
                                Skip = CBool(.RemDbNCC = 0 AndAlso .RemDbCurr = 0 AndAlso .RemCrNCC = 0 AndAlso .RemCrCurr = 0)
                            Else
                                Skip = .Skip
                            End If
                            If Skip Then
                                ' With a breakdown, a hidden row comes back if another buffered
                                ' row with the same keys has a balance. For an aggregate, that is
                                ' a child with a balance.
                                If ShowPartners OrElse ShowAnalytics1 OrElse ShowAnalytics2 Then
                                    mAccCode = .AccCode
                                    mPartCode = .PartCode
                                    mCurrCode = .CurrCode
                                    mAn1Code = .Analytic1Code
                                    mPartnerRow = .PartnerRow
                                    mAn1Row = .Analytic1Row
                                    mAn2Row = .Analytic2Row
                                    mLeaf = .Leaf
                                    If Not mAn2Row Then
                                        Skip = COA_Rows.FindIndex(AddressOf FindRowInListBySyntAcc) < 0
                                    End If
                                End If
                            End If
                            If Not Skip Then
                                '¿Õß¿ÚöÚÈÆ²ìòðøÔêîÐÂæã桲
                                OrderCurStr = If(String.IsNullOrWhiteSpace(CurrCode), .CurrCode, CurrCode).Trim

                                '¿Õßä¿æà øæîðù ¿û¿ÚæðÜéÞÚ嶲ÔôæðîÎ²ìæÀÈðÌæç¿ÚòìôæÐÂæîââÌÚÚæøæÂç
                                GroupCode = .AccCode
                                '²ðïìòÜòÚêîÒæøÀ²ô
                                .AccCode = If(ShowLastLevel, .AccCode, .AccCodeForTree)

                                '²æ ôÀäÆæÆÐÊðîÎ²ìæ õÊÐàÆòÐã¿ÚÀæððÆÐÜôòÀÿØâæ£èÜðÔÀàð㿾
                                If ShowAsTree Then


                                    If .PartnerRow Then
                                        ' The key runs from the innermost code outward. Partner P7
                                        ' under account 101 in currency C1 gets key "P7!101!C1"
                                        ' and parent "101!C1", which is the account row's key.
                                        .AccCodeForTree = .PartCode & "!" & GroupCode
                                        '¿Õß²Ô ÚÊÕñôôÐÂèØÀäòÜ÷ü²Øêôí²Àæ©
                                        .Parent = GroupCode
                                        If Not String.IsNullOrWhiteSpace(OrderCurStr) Then
                                            .AccCodeForTree += "!" & OrderCurStr
                                            .Parent += "!" & OrderCurStr
                                        End If
                                        '²
                                        '¿Õßðâîêâô ÆæÆÐÊðîÎ²ìæôÚêÀÆæëÀè²ÊÊðîÎ²ìõÖÐðæÜö8ÚæøÐäòÀãêøÖ
                                        .PartCode = GroupCode
                                        '²
                                    ElseIf .Analytic1Row Then
                                        ' Analytic 1 A1 with partner P7 gives key "A1!P7!101!C1"
                                        ' and parent "P7!101!C1", which matches the partner row's
                                        ' key. Without a partner, the parent is the account key.
                                        .AccCodeForTree = .Analytic1Code
                                        '¿Õß²æîðù !ÆðÊòÐó¿ÚÀæððÆÐÊðîÎ²è.
                                        '²Òò²ìæô Çìâêîøï» âèèÌÚÐÜòêÖÐðæÆòðîÎ²ìæêï.
                                        .Parent = ""
                                        If Not String.IsNullOrWhiteSpace(.PartCode) Then
                                            .AccCodeForTree += "!" & .PartCode
                                            .Parent = .PartCode & "!"
                                        End If
                                        .AccCodeForTree += "!" & GroupCode
                                        .Parent += GroupCode

                                        If Not String.IsNullOrWhiteSpace(OrderCurStr) Then
                                            .AccCodeForTree += "!" & OrderCurStr
                                            .Parent += "!" & OrderCurStr
                                        End If
                                    ElseIf .Analytic2Row Then
                                        ' Analytic 2 keys put the analytic 1 code before the
                                        ' partner code, so their parent matches an analytic 1 row
                                        ' key.
                                        .AccCodeForTree = .Analytic2Code
                                        '¿Õß²æîðù !ÆðÊòÐó¿ÚÀæððÆÐÊðîÎ²è.
                                        '²Òò²ìæô ÇìâêîøïºâèèÌÚÐÜòêÖÐðæÆòðîÎ²ìæêï.
                                        .Parent = ""
                                        If Not String.IsNullOrWhiteSpace(.Analytic1Code) Then
                                            .AccCodeForTree += "!" & .Analytic1Code
                                            .Parent = .Analytic1Code & "!"
                                        End If
                                        If Not String.IsNullOrWhiteSpace(.PartCode) Then
                                            .AccCodeForTree += "!" & .PartCode
                                            .Parent += .PartCode & "!"
                                        End If

                                        .AccCodeForTree += "!" & GroupCode
                                        .Parent += GroupCode

                                        If Not String.IsNullOrWhiteSpace(OrderCurStr) Then
                                            .AccCodeForTree += "!" & OrderCurStr
                                            .Parent += "!" & OrderCurStr
                                        End If
                                    Else
                                        ' An account row's key is its code plus currency. Its
                                        ' parent gets the currency suffix only when a report
                                        ' currency is set; otherwise the fPARENT value is kept.
                                        .AccCodeForTree = GroupCode
                                        '¿ÕßãêõÚæøÐãêø¿ÐàðÕð²¾ß¿Ð˨ðæÂæîôâèèÌÚÐÜòÐôæÆòðîÎ²ìòæôòÕß²Ô ÚÊÕñôôÐÂèØÚûà½
                                        If Not String.IsNullOrWhiteSpace(OrderCurStr) Then
                                            .AccCodeForTree += "!" & OrderCurStr
                                        End If
                                        '²
                                        If Not String.IsNullOrWhiteSpace(CurrCode) Then
                                            '¿Õß¿êâôñâôâÆæð¿ÚðææòôòÆÆŨîêòârðÕð²ôòúÂæîÚòÚìòÈðéàÜ£Õõóþ»ï²Äèò²ÊÊðîÎ²ìõÔôæðîÎ²ìæ ÖÐðæÆòðîÎ²ìæê ²ìÆìæ
                                            .Parent += "!" & OrderCurStr
                                            '²

                                        End If
                                    End If
                                End If
                                'øôÀäÑéùÂîìÜôîÚêîÒæøÀ²ô
                                BOS.CS.SplitRem(.RemDbNCC - .RemCrNCC, RemDB, RemCR, .AccType)

                                .RemDbNCC = RemDB
                                .RemCrNCC = RemCR

                                '# ücôøìØàîÜéòðÆÜòÀÀòÕðÜÆò²Øíâæêôæ¿Õßä¿æà
                                If String.IsNullOrWhiteSpace(CurrCode) AndAlso Not .Leaf Then
                                    .RemDbCurr = Nothing
                                    .RemCrCurr = Nothing
                                Else
                                    .RemDbCurr = .RemDbCurr
                                    .RemCrCurr = .RemCrCurr
                                End If

                                Me.AddRow(COA_Row)
                            End If
                        End With
                    Next
                End If
            Else
                '¿Õßä¿æà¿ËæìòÆðæøîÚêîÒæøÀ²ôòÂŨðÜòðØíôÜÆò²ìæÜòêôðäðìÆæ
                For Each COA_Row In COA_Rows
                    InitRemDb = 0 : InitRemCr = 0
                    ' ¿ÚòêÈæðîÚðâòßâèêàîÐÂæã桲¿Úêû¿¿É²ôîÒæøÀ²ôçìëâêîøïÞÆððïÝîèÂ寪 ñÚçìëâêîø¾Ø䮯ëâêîøï桲

                    If Not String.IsNullOrWhiteSpace(CurrCode) OrElse ReportCurrTypes = "1" Then
                        RowCOA = New DataRow(Schema)

                        BOS.CS.GetRemByAccount(COA_Row.AccCode, CurrCode, [Date], InitRemDb, InitRemCr)

                        ' ôÔæÀÑéùÂîìÜôîÚêîÒæøÀ²ô
                        BOS.CS.SplitRem(InitRemCr, RemDB, RemCR, COA_Row.AccType)
                        With RowCOA
                            .Partner = COA_Row.Partner
                            .AnalyticGroup1 = COA_Row.AnalyticGroup1
                            .AnalyticGroup2 = COA_Row.AnalyticGroup2
                            .CurrCode = CurrCode
                            .AccCode = COA_Row.AccCode
                            .Caption = COA_Row.Caption
                            .AccType = COA_Row.AccType
                            .Leaf = COA_Row.Leaf
                            .Ident = COA_Row.Ident
                            .OffBalance = COA_Row.OffBalance
                            .Analytic1 = COA_Row.Analytic1
                            .Analytic2 = COA_Row.Analytic2

                            .RemDbNCC = RemDB
                            .RemCrNCC = RemCR

                            BOS.CS.SplitRem(InitRemDb, RemDB, RemCR, .AccType)
                            .RemDbCurr = RemDB
                            .RemCrCurr = RemCR
                        End With

                        If ShowNullRows Then
                            Me.AddRow(RowCOA)
                        Else
                            ' All-zero rows are dropped unless ShowNullRows is set. The same rule
                            ' is applied to each per-currency row below.
                            If CBool(RowCOA.RemDbNCC <> 0 OrElse RowCOA.RemDbCurr <> 0 OrElse RowCOA.RemCrNCC <> 0 OrElse RowCOA.RemCrCurr <> 0) Then
                                Me.AddRow(RowCOA)
                            End If
                        End If
                    Else
                        ' The account's CurrString selects the currencies, and each currency gets
                        ' its own row and its own balance query.
                        Dim Acc As AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(COA_Row.AccCode, False)
                        Dim alCurs As List(Of QuataVik.Core.Directories.CurrencyRow) = BOS.Cache.Currencies.GetList(False, Acc.CurrString)
                        For Each C As QuataVik.Core.Directories.CurrencyRow In alCurs
                            RowCOA = New DataRow(Schema)

                            BOS.CS.GetRemByAccount(COA_Row.AccCode, C.Curr, [Date], InitRemDb, InitRemCr)

                            ' ôÔæÀÑéùÂîìÜôîÚêîÒæøÀ²ô
                            BOS.CS.SplitRem(InitRemCr, RemDB, RemCR, COA_Row.AccType)
                            With RowCOA
                                .Partner = COA_Row.Partner
                                .AnalyticGroup1 = COA_Row.AnalyticGroup1
                                .AnalyticGroup2 = COA_Row.AnalyticGroup2
                                .CurrCode = C.Curr
                                .AccCode = COA_Row.AccCode
                                If ShowAsTree Then
                                    ' In tree mode, each currency row is keyed as account code,
                                    ' then "!", then currency code.
                                    .AccCodeForTree = .AccCode & "!" & .CurrCode
                                End If
                                .Caption = COA_Row.Caption
                                .AccType = COA_Row.AccType
                                .Leaf = COA_Row.Leaf
                                .Ident = COA_Row.Ident
                                .OffBalance = COA_Row.OffBalance
                                .Analytic1 = COA_Row.Analytic1
                                .Analytic2 = COA_Row.Analytic2

                                .RemDbNCC = RemDB
                                .RemCrNCC = RemCR

                                BOS.CS.SplitRem(InitRemDb, RemDB, RemCR, .AccType)
                                .RemDbCurr = RemDB
                                .RemCrCurr = RemCR
                            End With

                            If ShowNullRows Then
                                Me.AddRow(RowCOA)
                            Else
                                If CBool(RowCOA.RemDbNCC <> 0 OrElse RowCOA.RemDbCurr <> 0 OrElse RowCOA.RemCrNCC <> 0 OrElse RowCOA.RemCrCurr <> 0) Then
                                    Me.AddRow(RowCOA)
                                End If
                            End If
                        Next
                    End If
                Next
            End If

        End Sub
    End Class

End Namespace
