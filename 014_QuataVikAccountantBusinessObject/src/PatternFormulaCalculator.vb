' Turns a stored posting pattern into a list of EntriesRow objects, and recomputes those rows
' after a user edits them. Each pattern cell is a small expression: a literal code, a "?" prompt,
' a parameter token such as P(CUR), a reference to an earlier row such as DB(2), or, for amounts,
' a formula handed to FormulaEngine. A per-field evaluator turns each cell into a value and a
' read-only flag. Each value is stored in one of two dictionaries keyed by a field prefix plus the
' 1-based pattern row number, and later cells read earlier rows from there, so rows and fields
' must be evaluated in order. GenerateTransactions clears those dictionaries before building rows,
' while RecalculateRows reuses them; three of the shared Parse functions classify single
' expressions for the evaluators.
Imports QuataVik.Accountant.BusinessObjects.EntriesEngine
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core
Imports System.ComponentModel
Imports System.CodeDom
Imports System.Text.RegularExpressions
Imports System.Text

Public Class PatternFormulaCalculator
    ''' <summary>
    ''' Source of the account, partner and analytic caches, the NCC currency code and the CS
    ''' exchange-rate service used by the evaluators below.
    ''' </summary>
    Private Property MyBOS As BusinessObjectsServer

    ''' <summary>
    ''' Params starts with today's date and the server's NCC currency, so P(CUR) and amount
    ''' conversions have values before a caller sets anything else.
    ''' </summary>
    Sub New(BOS As BusinessObjectsServer)
        MyBOS = BOS
        Me.Params = New PatternParams(Today, BOS.NCC)

    End Sub


    ''' <summary>
    ''' Supplies every parameter value a pattern can use: the P(...) token values, the parameter
    ''' currency, its course, the rate date and the default comment.
    ''' </summary>
    Public WithEvents Params As PatternParams

    ''' <summary>
    ''' CurrentDate, DateBegin and DateEnd are read only when an amount falls through to the
    ''' FormulaEngine branch of evalSummaExpression, so setting them matters only for formula
    ''' amounts.
    ''' </summary>
    Public Property CurrentDate As Date

    Public Property DateBegin As Date

    Public Property DateEnd As Date

    ''' <summary>
    ''' Amount results keyed "SUMMACUR" or "SUMMANCC" plus the row number, e.g. "SUMMANCC3"; this
    ''' dictionary is passed to FormulaEngine so formulas can read earlier rows.
    ''' </summary>
    Dim CachedSummaValues As New Dictionary(Of String, Decimal)
    ''' <summary>
    ''' Code results keyed by field prefix plus row number, e.g. "DBACC2" or "CURCR4"; row-reference
    ''' patterns such as DB(2) or PRCR(1) are resolved by looking up these keys.
    ''' </summary>
    Dim CachedStringValues As New Dictionary(Of String, String)

    ''' <summary>
    ''' Text replacement is case-sensitive, so the tokens must already be upper case; most callers
    ''' upper-case and strip spaces first. Amount parameters are inserted as their string form, e.g.
    ''' "P(SUMMACUR)*2" becomes "150*2" when ParamSumCUR is 150.
    ''' </summary>
    Private Function SubstituteParamValues(SourceStr As String) As String
        SourceStr = SourceStr.Replace("P(SUMMACUR)", Params.ParamSumCUR)
        SourceStr = SourceStr.Replace("P(SUMMANC)", Params.ParamSumNDE)
        SourceStr = SourceStr.Replace("P(CUR)", Params.ParamCURCode)
        Return SourceStr
    End Function
    ''' <summary>
    ''' Re-evaluates rows from startind to the end after an edit, so rows that reference the edited
    ''' one pick up its new value. ChangedColName and OldValue let the method tell whether a
    ''' currency really changed, because by the time it runs the row already holds the new currency.
    ''' </summary>
    Public Sub RecalculateRows(startind As Integer, Trans As BindingList(Of QuataVik.Accountant.BusinessObjects.EntriesEngine.EntriesRow), ChangedColName As String, OldValue As Object)
        ' The read-only flags set by the evaluators are discarded here; they are only assigned to
        ' rows by GenerateTransactions.
        Dim bReadOnly As Boolean
        Dim bCurChanged As Boolean
        Dim AccRoot As String = ""
        If Not IsNothing(Trans) Then
            For i = startind To Trans.Count - 1
                Dim point = Trans.Item(i)
                ' Code fields are re-evaluated only for rows that came from a pattern (PatRowNum
                ' is 1-based); the amount steps below run for every row.
                If point.PatRowNum > 0 Then

                    With point
                        ' Reset per pattern row; it becomes True when either currency differs from
                        ' its value before this pass.
                        bCurChanged = False
                        ' Only patterns with a parenthesis (row references and P(...) tokens)
                        ' depend on other values, so plain codes and "?" prompts keep whatever the
                        ' user typed.
                        If .SyntAccountCodeDbPat.Contains("(") Then
                            point.SyntAccountCodeDb = evalAccountExpression(.SyntAccountCodeDbPat, bReadOnly, .PatRowNum, "DBACC", AccRoot)
                        End If
                        ' The current value is written back even when not re-evaluated, so
                        ' references from later rows see the user's edit rather than the value
                        ' from generation.
                        CachedStringValues.Item("DBACC" & .PatRowNum) = point.SyntAccountCodeDb

                        If .SyntAccountCodeCrPat.Contains("(") Then
                            point.SyntAccountCodeCr = evalAccountExpression(.SyntAccountCodeCrPat, bReadOnly, .PatRowNum, "CRACC", AccRoot)
                        End If
                        CachedStringValues.Item("CRACC" & .PatRowNum) = point.SyntAccountCodeCr

                        If .PartCodeDbPat.Contains("(") Then
                            point.PartCodeDb = evalPartnerExpression(.PartCodeDbPat, bReadOnly, .PatRowNum, "PRDB")
                        End If
                        CachedStringValues.Item("PRDB" & .PatRowNum) = point.PartCodeDb

                        If .Analytic1CodeDbPat.Contains("(") Then
                            point.Analytic1CodeDb = evalAnalytic1Expression(.Analytic1CodeDbPat, bReadOnly, .PatRowNum, "AN1DB")
                        End If
                        CachedStringValues.Item("AN1DB" & .PatRowNum) = point.Analytic1CodeDb

                        If .Analytic2CodeDbPat.Contains("(") Then
                            point.Analytic2CodeDb = evalAnalytic2Expression(.Analytic2CodeDbPat, bReadOnly, .PatRowNum, "AN2DB")
                        End If
                        CachedStringValues.Item("AN2DB" & .PatRowNum) = point.Analytic2CodeDb

                        If .PartCodeCrPat.Contains("(") Then
                            point.PartCodeCr = evalPartnerExpression(.PartCodeCrPat, bReadOnly, .PatRowNum, "PRCR")
                        End If
                        CachedStringValues.Item("PRCR" & .PatRowNum) = point.PartCodeCr

                        If .Analytic1CodeCrPat.Contains("(") Then
                            point.Analytic1CodeCr = evalAnalytic1Expression(.Analytic1CodeCrPat, bReadOnly, .PatRowNum, "AN1CR")
                        End If
                        CachedStringValues.Item("AN1CR" & .PatRowNum) = point.Analytic1CodeCr

                        If .Analytic2CodeCrPat.Contains("(") Then
                            point.Analytic2CodeCr = evalAnalytic2Expression(.Analytic2CodeCrPat, bReadOnly, .PatRowNum, "AN2CR")
                        End If
                        CachedStringValues.Item("AN2CR" & .PatRowNum) = point.Analytic2CodeCr

                        ' When the edited column is this currency, the row already holds the new
                        ' value, so OldValue is the only source for the previous one; otherwise
                        ' the value before re-evaluation is used.
                        Dim OldCurDb As String
                        If ChangedColName = "CurrDb" Then
                            OldCurDb = CStr(OldValue)
                        Else
                            OldCurDb = point.CurrCodeDb
                        End If
                        If .CurrCodeDbPat.Contains("(") Then
                            point.CurrCodeDb = evalCurrCodeExpression(.CurrCodeDbPat, bReadOnly, .PatRowNum, "CURDB")
                        End If
                        bCurChanged = bCurChanged OrElse (OldCurDb <> point.CurrCodeDb)
                        CachedStringValues.Item("CURDB" & .PatRowNum) = point.CurrCodeDb

                        Dim OldCurCr As String
                        If ChangedColName = "CurrCr" Then
                            OldCurCr = CStr(OldValue)
                        Else
                            OldCurCr = point.CurrCodeCr
                        End If
                        If .CurrCodeCrPat.Contains("(") Then
                            point.CurrCodeCr = evalCurrCodeExpression(.CurrCodeCrPat, bReadOnly, .PatRowNum, "CURCR")
                        End If
                        bCurChanged = bCurChanged OrElse OldCurCr <> point.CurrCodeCr
                        CachedStringValues.Item("CURCR" & .PatRowNum) = point.CurrCodeCr

                        ' Stops a Nothing comment from leaving the row after recalculation.
                        If IsNothing(point.Comment) Then
                            point.Comment = ""
                        End If

                    End With
                End If
                ' A direct edit of the currency amount or either currency forces the NCC amount to
                ' be converted again, even if the currency codes came out unchanged.
                If ChangedColName.Inlist("SummaCurr", "CurrCr", "CurrDb") Then
                    bCurChanged = True
                End If
                ' SummCurr is evaluated before SummNCC because the NCC conversion takes it as
                ' input.
                If point.SummCurrPat.Contains("(") Then
                    point.SummCurr = evalSummaExpression(point.SummCurrPat, bReadOnly, point.PatRowNum, False)
                End If
                CachedSummaValues.Item("SUMMACUR" & point.PatRowNum) = point.SummCurr

                ' Recomputed when the pattern is a formula or token, or when a currency changed;
                ' RecalcValue carries bCurChanged, so a plain numeric NCC amount is kept unless a
                ' currency change forces conversion.
                If point.SummNCCPat.Contains("(") OrElse bCurChanged Then
                    point.SummNCC = evalSummaExpression(point.SummNCCPat, bReadOnly, point.PatRowNum, True, point.SummCurr, point.CurrCodeDb, point.CurrCodeCr, bCurChanged, point.SummNCC)
                End If
                CachedSummaValues.Item("SUMMANCC" & point.PatRowNum) = point.SummNCC
                point.IsSystemGenerated = False
            Next


        End If

    End Sub
    ''' <summary>
    ''' Builds one EntriesRow per pattern row, numbering them from 1 and evaluating fields in a
    ''' fixed order: Db account, Cr account, Db partner and analytics, Cr partner and analytics,
    ''' both currencies, currency amount, NCC amount, comment. A cell may reference only values
    ''' already cached, so a Cr account can use DB(n) of its own row, but a Db account cannot use
    ''' CR(n) of the same row. Evaluator exceptions (ASException) are not caught here.
    ''' </summary>
    Public Function GenerateTransactions(po As PersistableObject, PatternCode As String) As BindingList(Of QuataVik.Accountant.BusinessObjects.EntriesEngine.EntriesRow)
        GenerateTransactions = New BindingList(Of QuataVik.Accountant.BusinessObjects.EntriesEngine.EntriesRow)
        Dim bReadOnly As Boolean
        Dim AccRoot As String = ""
        Dim ind As Integer = 1
        ' Both caches are emptied so references cannot resolve to values left by an earlier
        ' pattern.
        CachedStringValues.Clear()
        CachedSummaValues.Clear()
        Dim ptrn As New PatternDefinition(MyBOS, PatternCode)
        For Each ptrnrow In ptrn.Rows
            Dim row As New EntriesRow(po)
            With ptrnrow
                ' PatRowNum and the cache keys share this 1-based counter, which is what DB(1),
                ' PRCR(2) and similar references point to.
                row.PatRowNum = ind
                row.SyntAccountCodeDbPat = .SyntAccountCodeDb
                ' AccRoot is passed ByRef and is only overwritten by some pattern types, so it is
                ' cleared before each account field to avoid inheriting the previous root.
                AccRoot = ""
                row.SyntAccountCodeDb = evalAccountExpression(.SyntAccountCodeDb, bReadOnly, ind, "DBACC", AccRoot)
                ' The flag comes from the evaluator call just above; each field reads bReadOnly
                ' right after its own evaluation, so the order of these pairs matters.
                row.SyntAccountCodeDbIsReadOnly = bReadOnly
                row.SyntAccountCodeDbRoot = AccRoot

                row.SyntAccountCodeCrPat = .SyntAccountCodeCr
                AccRoot = ""
                row.SyntAccountCodeCr = evalAccountExpression(.SyntAccountCodeCr, bReadOnly, ind, "CRACC", AccRoot)
                row.SyntAccountCodeCrIsReadOnly = bReadOnly
                row.SyntAccountCodeCrRoot = AccRoot

                ' The placeholder literal in the pattern is removed so it is treated as an empty
                ' cell.
                .PartCodeDb = Replace(.PartCodeDb, "<ընտրել>", "")
                ' The raw pattern is kept in the *Pat property so RecalculateRows can decide later
                ' whether the field needs re-evaluation.
                row.PartCodeDbPat = If(IsNothing(.PartCodeDb), "", .PartCodeDb)
                row.PartCodeDb = evalPartnerExpression(.PartCodeDb, bReadOnly, ind, "PRDB")
                row.PartCodeDbIsReadOnly = bReadOnly

                .Analytic1CodeDb = Replace(.Analytic1CodeDb, "<ընտրել>", "")
                row.Analytic1CodeDbPat = If(IsNothing(.Analytic1CodeDb), "", .Analytic1CodeDb)
                row.Analytic1CodeDb = evalAnalytic1Expression(.Analytic1CodeDb, bReadOnly, ind, "AN1DB")
                row.Analytic1CodeDbIsReadOnly = bReadOnly

                .Analytic2CodeDb = Replace(.Analytic2CodeDb, "<ընտրել>", "")
                row.Analytic2CodeDbPat = If(IsNothing(.Analytic2CodeDb), "", .Analytic2CodeDb)
                row.Analytic2CodeDb = evalAnalytic2Expression(.Analytic2CodeDb, bReadOnly, ind, "AN2DB")
                row.Analytic2CodeDbIsReadOnly = bReadOnly


                .PartCodeCr = Replace(.PartCodeCr, "<ընտրել>", "")
                row.PartCodeCrPat = If(IsNothing(.PartCodeCr), "", .PartCodeCr)

                row.PartCodeCr = evalPartnerExpression(.PartCodeCr, bReadOnly, ind, "PRCR")
                row.PartCodeCrIsReadOnly = bReadOnly

                .Analytic1CodeCr = Replace(.Analytic1CodeCr, "<ընտրել>", "")
                row.Analytic1CodeCrPat = If(IsNothing(.Analytic1CodeCr), "", .Analytic1CodeCr)
                row.Analytic1CodeCr = evalAnalytic1Expression(.Analytic1CodeCr, bReadOnly, ind, "AN1CR")
                row.Analytic1CodeCrIsReadOnly = bReadOnly

                .Analytic2CodeCr = Replace(.Analytic2CodeCr, "<ընտրել>", "")
                row.Analytic2CodeCrPat = If(IsNothing(.Analytic2CodeCr), "", .Analytic2CodeCr)
                row.Analytic2CodeCr = evalAnalytic2Expression(.Analytic2CodeCr, bReadOnly, ind, "AN2CR")
                row.Analytic2CodeCrIsReadOnly = bReadOnly

                ' Currencies are evaluated before the amounts because the NCC amount conversion
                ' reads them from the row.
                row.CurrCodeDbPat = .CurrCodeDb
                row.CurrCodeDb = evalCurrCodeExpression(.CurrCodeDb, bReadOnly, ind, "CURDB")
                row.CurrCodeDbIsReadOnly = bReadOnly

                row.CurrCodeCrPat = .CurrCodeCr
                row.CurrCodeCr = evalCurrCodeExpression(.CurrCodeCr, bReadOnly, ind, "CURCR")
                row.CurrCodeCrIsReadOnly = bReadOnly

                row.SummCurrPat = .SummCurr
                row.SummCurr = evalSummaExpression(.SummCurr, bReadOnly, ind, False)
                row.SummCurrIsReadOnly = bReadOnly

                row.SummNCCPat = .SummNCC
                ' RecalcValue is True, so on generation an NCC amount of "", "?" or a plain number
                ' is converted from SummCurr whenever a non-NCC currency is involved.
                row.SummNCC = evalSummaExpression(.SummNCC, bReadOnly, ind, True, row.SummCurr, row.CurrCodeDb, row.CurrCodeCr, True, row.SummNCC)
                row.SummNCCIsReadOnly = bReadOnly

                row.CommentPat = .Comment
                ' A leading "?" makes the comment editable; a lone "?" falls back to
                ' Params.ParamComment. Any other comment is trimmed and made read-only.
                If .Comment.StartsWith("?") Then
                    row.Comment = .Comment.Substring(1)
                    If row.Comment = "" Then
                        row.Comment = Params.ParamComment
                    End If
                    row.CommentIsReadOnly = False
                Else
                    row.Comment = .Comment.Trim
                    row.CommentIsReadOnly = True
                End If
                ind = ind + 1
            End With
            row.IsSystemGenerated = False
            GenerateTransactions.Add(row)
        Next



    End Function

    ''' <summary>
    ''' Returns the account code for one pattern cell, sets bReadOnly, sets AccRoot for "code?"
    ''' patterns, and caches the result under DbCr plus rownum. Examples: "4411?" gives "4411",
    ''' editable, root "4411"; "4411" gives "4411", read-only; "DB(2)" gives the cached "DBACC2",
    ''' read-only, and throws if that key is missing.
    ''' </summary>
    Private Function evalAccountExpression(p1 As String, ByRef bReadOnly As Boolean, rownum As Integer, DbCr As String, ByRef AccRoot As String) As String
        Dim Res As String
        Dim acp As New AccountPatternParseResult
        Dim acctype As AccountPatternType
        ' Row checking is off (-1) in the parser; the cache lookup below is the only guard against
        ' references to rows not yet evaluated. The parser normalises its own copy, and p1 stays
        ' raw until substitution.
        acctype = ParseAccountExpression(p1, -1, acp)
        p1 = SubstituteParamValues(p1)
        ' "code?" pattern: the prefix is both the suggested account and the root, and the user may
        ' change it.
        If acctype = AccountPatternType.Account_Question Then
            Res = acp.Account
            If Res = "" AndAlso acp.RootAccount <> "" Then
                Res = acp.RootAccount
            End If
            bReadOnly = False
            AccRoot = acp.RootAccount
        ElseIf acctype = AccountPatternType.Account Then
            ' Plain account code: fixed and not editable.
            Res = acp.Account
            bReadOnly = True
            AccRoot = ""
        ElseIf acctype = AccountPatternType.Question_Account Then
            ' Reached for "", "?", "?code" and for text the parser rejected. The evaluator decides
            ' editability itself and ignores acp.IsReadOnly.
            Dim bLeaf As Boolean = False
            ' Rescue for codes the parser's \w patterns reject, e.g. "221.1": the dot fails ^\w+$,
            ' so the parser reports an invalid pattern. If the whole text is a leaf account in the
            ' cache, it is used as a fixed account. If it starts with "?" and the rest is a leaf
            ' account, that rest becomes the editable suggestion.
            If acp.ErrorText.Contains(p1 & " Invalid pattern!") Then
                Dim acv As AccountsCacheRow = MyBOS.Cache.Accounts.GetAccountByCode(p1.Trim, True)
                bLeaf = acv IsNot Nothing AndAlso acv.Leaf
                If Not bLeaf AndAlso Regex.IsMatch(p1, "^\?") Then
                    acv = MyBOS.Cache.Accounts.GetAccountByCode(p1.Substring(1, p1.Length - 1).Trim, True)
                    If acv IsNot Nothing AndAlso acv.Leaf Then
                        acp.Account = p1.Substring(1, p1.Length - 1).Trim
                    End If
                End If

            End If
            ' A leaf match keeps the text as a read-only code; otherwise the suggestion from the
            ' parser or the rescue is editable and has no root.
            If bLeaf Then
                Res = p1.Trim
                bReadOnly = True
            Else
                Res = acp.Account
                bReadOnly = False
                AccRoot = ""
            End If

        ElseIf acctype = AccountPatternType.DBRownum OrElse acctype = AccountPatternType.CrRowNum Then
            ' Row reference: DB(n) reads "DBACC" plus n and CR(n) reads "CRACC" plus n from the
            ' cache. Unlike the partner and analytic evaluators, no row-number comparison is made
            ' here.
            bReadOnly = True
            Dim arr As String
            If acctype = AccountPatternType.DBRownum Then
                arr = "DBACC"
            Else
                arr = "CRACC"
            End If
            If CachedStringValues.ContainsKey(arr & acp.Rownum) Then
                Res = CachedStringValues(arr & acp.Rownum)
            Else
                Throw New ASException(p1 & " Invalid pattern!")
            End If

        Else
            ' Any pattern type not handled above is used as the trimmed text, read-only.
            Res = p1.Trim
            bReadOnly = True
        End If
        ' The result is stored under the calling field's own key so later rows can reference it;
        ' either branch leaves the key mapped to Res.
        If CachedStringValues.ContainsKey(DbCr & rownum) Then
            CachedStringValues.Item(DbCr & rownum) = Res
        Else
            CachedStringValues.Add(DbCr & rownum, Res)
        End If
        Return Res
    End Function

    ''' <summary>
    ''' Returns the partner code for one cell and caches it under dbcr plus rownum. The text is
    ''' upper-cased, stripped of spaces and has P(...) tokens replaced before parsing, so "?abc"
    ''' yields the editable suggestion "ABC" and "" yields a read-only empty partner.
    ''' </summary>
    Private Function evalPartnerExpression(p1 As String, ByRef bReadOnly As Boolean, rownum As Integer, dbcr As String) As String
        If IsNothing(p1) Then
            p1 = ""
        End If
        p1 = p1.Trim
        ' Normalising here keeps p1 identical to the parser's copy, so the ErrorText comparison
        ' below can match.
        p1 = p1.ToUpper
        p1 = p1.Replace(" ", "")
        p1 = SubstituteParamValues(p1)
        Dim Res As String = ""
        bReadOnly = False
        Dim acp As New PartnerPatternParseResult
        Dim acctype As PartnerPatternType = ParsePartnerExpression(p1, -1, acp)
        If acctype = PartnerPatternType.Question_Partner Then
            Dim bLeaf As Boolean = False
            ' Same rescue as for accounts, but any partner found in the cache counts, with no leaf
            ' check. Example: "?P.01" fails ^\?\w+$ because of the dot, so the cache is asked for
            ' "P.01".
            If acp.ErrorText.Contains(p1 & " Invalid pattern!") Then
                bLeaf = MyBOS.Cache.Partners.GetPartnerByCode(p1.Trim, True) IsNot Nothing
                If Not bLeaf AndAlso Regex.IsMatch(p1, "^\?") Then
                    If MyBOS.Cache.Partners.GetPartnerByCode(p1.Substring(1, p1.Length - 1).Trim, True) IsNot Nothing Then
                        acp.Partner = p1.Substring(1, p1.Length - 1).Trim
                    End If
                End If
            End If
            If Not bLeaf Then
                Res = acp.Partner
            Else
                Res = p1.Trim
                bReadOnly = True
            End If

        ElseIf acctype = PartnerPatternType.PRDBRownum OrElse acctype = PartnerPatternType.PRCrRowNum Then
            ' PRDB(n) and PRCR(n) read earlier rows from the cache. n must be below the current
            ' row: in row 3, "PRDB(3)" throws "Invalid reference!", while "PRDB(2)" reads key
            ' "PRDB2".
            Dim arr As String
            If acctype = PartnerPatternType.PRDBRownum Then
                arr = "PRDB"
            Else
                arr = "PRCR"
            End If
            bReadOnly = True
            If acp.Rownum >= rownum Then
                Throw New ASException(p1 & " Invalid reference!")
            Else
                If CachedStringValues.ContainsKey(arr & acp.Rownum.ToString) Then
                    Res = CachedStringValues(arr & acp.Rownum)
                Else
                    Throw New ASException(p1 & " Invalid pattern!")
                End If

            End If
        Else
            ' Plain partner codes, including "", become read-only values.
            Res = p1.Trim
            bReadOnly = True
        End If
        If CachedStringValues.ContainsKey(dbcr & rownum) Then
            CachedStringValues.Item(dbcr & rownum) = Res
        Else
            CachedStringValues.Add(dbcr & rownum, Res)
        End If
        Return Res
    End Function

    ''' <summary>
    ''' Same flow as evalPartnerExpression for analytic group 1: the rescue looks up AnalyticGroup1,
    ''' and only AN1DB(n) and AN1CR(n) are treated as references.
    ''' </summary>
    Private Function evalAnalytic1Expression(p1 As String, ByRef bReadOnly As Boolean, rownum As Integer, dbcr As String) As String
        If IsNothing(p1) Then
            p1 = ""
        End If
        p1 = p1.Trim
        p1 = p1.ToUpper
        p1 = p1.Replace(" ", "")
        p1 = SubstituteParamValues(p1)
        Dim Res As String = ""
        bReadOnly = False
        Dim acp As New AnalyticPatternParseResult
        Dim acctype As AnalyticPatternType = ParseAnalyticExpression(p1, -1, acp)
        If acctype = AnalyticPatternType.Question_Analitc Then
            Dim bLeaf As Boolean = False
            If acp.ErrorText.Contains(p1 & " Invalid pattern!") Then
                bLeaf = MyBOS.Cache.AnalyticGroup1.GetAnalyticGroup1ByCode(p1.Trim, True) IsNot Nothing
                If Not bLeaf AndAlso Regex.IsMatch(p1, "^\?") Then
                    If MyBOS.Cache.AnalyticGroup1.GetAnalyticGroup1ByCode(p1.Substring(1, p1.Length - 1).Trim, True) IsNot Nothing Then
                        acp.Analytic = p1.Substring(1, p1.Length - 1).Trim
                    End If
                End If
            End If
            If Not bLeaf Then
                Res = acp.Analytic
            Else
                Res = p1.Trim
                bReadOnly = True
            End If

        ElseIf acctype = AnalyticPatternType.AN1DBRownum OrElse acctype = AnalyticPatternType.AN1CRRownum Then
            Dim arr As String
            If acctype = AnalyticPatternType.AN1DBRownum Then
                arr = "AN1DB"
            Else
                arr = "AN1CR"
            End If
            bReadOnly = True
            If acp.Rownum >= rownum Then
                Throw New ASException(p1 & " Invalid reference!")
            Else
                If CachedStringValues.ContainsKey(arr & acp.Rownum.ToString) Then
                    Res = CachedStringValues(arr & acp.Rownum)
                Else
                    Throw New ASException(p1 & " Invalid pattern!")
                End If

            End If
        Else
            Res = p1.Trim
            bReadOnly = True
        End If
        If CachedStringValues.ContainsKey(dbcr & rownum) Then
            CachedStringValues.Item(dbcr & rownum) = Res
        Else
            CachedStringValues.Add(dbcr & rownum, Res)
        End If
        Return Res
    End Function


    ''' <summary>
    ''' Mirror of evalAnalytic1Expression for group 2: the rescue asks AnalyticGroup2, and only
    ''' AN2DB(n) and AN2CR(n) are resolved as references, so an AN1 reference here is kept as
    ''' literal read-only text.
    ''' </summary>
    Private Function evalAnalytic2Expression(p1 As String, ByRef bReadOnly As Boolean, rownum As Integer, dbcr As String) As String
        If IsNothing(p1) Then
            p1 = ""
        End If
        p1 = p1.Trim
        p1 = p1.ToUpper
        p1 = p1.Replace(" ", "")
        p1 = SubstituteParamValues(p1)
        Dim Res As String = ""
        bReadOnly = False
        Dim acp As New AnalyticPatternParseResult
        Dim acctype As AnalyticPatternType = ParseAnalyticExpression(p1, -1, acp)
        If acctype = AnalyticPatternType.Question_Analitc Then
            Dim bLeaf As Boolean = False
            If acp.ErrorText.Contains(p1 & " Invalid pattern!") Then
                bLeaf = MyBOS.Cache.AnalyticGroup2.GetAnalyticGroup2ByCode(p1.Trim, True) IsNot Nothing
                If Not bLeaf AndAlso Regex.IsMatch(p1, "^\?") Then
                    If MyBOS.Cache.AnalyticGroup2.GetAnalyticGroup2ByCode(p1.Substring(1, p1.Length - 1).Trim, True) IsNot Nothing Then
                        acp.Analytic = p1.Substring(1, p1.Length - 1).Trim
                    End If
                End If
            End If
            If Not bLeaf Then
                Res = acp.Analytic
            Else
                Res = p1.Trim
                bReadOnly = True
            End If
        ElseIf acctype = AnalyticPatternType.AN2DBRownum OrElse acctype = AnalyticPatternType.AN2CRRownum Then
            Dim arr As String
            If acctype = AnalyticPatternType.AN2DBRownum Then
                arr = "AN2DB"
            Else
                arr = "AN2CR"
            End If
            bReadOnly = True
            If acp.Rownum >= rownum Then
                Throw New ASException(p1 & " Invalid reference!")
            Else
                If CachedStringValues.ContainsKey(arr & acp.Rownum.ToString) Then
                    Res = CachedStringValues(arr & acp.Rownum)
                Else
                    Throw New ASException(p1 & " Invalid pattern!")
                End If

            End If
        Else
            Res = p1.Trim
            bReadOnly = True
        End If
        If CachedStringValues.ContainsKey(dbcr & rownum) Then
            CachedStringValues.Item(dbcr & rownum) = Res
        Else
            CachedStringValues.Add(dbcr & rownum, Res)
        End If
        Return Res
    End Function

    ''' <summary>
    ''' Returns a currency code without a separate parser and caches it under dbcr plus rownum. "?"
    ''' suggests the parameter currency (editable), "?XXX" suggests XXX (editable), P(CUR) fixes the
    ''' parameter currency, CURDB(n) and CURCR(n) copy an earlier row, and any other text is a fixed
    ''' code.
    ''' </summary>
    Private Function evalCurrCodeExpression(p1 As String, ByRef bReadOnly As Boolean, rownum As Integer, dbcr As String) As String
        Dim Res As String
        If IsNothing(p1) Then
            p1 = ""
        End If
        p1 = p1.Trim
        p1 = p1.ToUpper
        p1 = p1.Replace(" ", "")
        bReadOnly = False
        If p1 = "?" Then
            Res = Params.ParamCURCode()
        ElseIf p1.StartsWith("?") Then
            Res = p1.Substring(1, p1.Length - 1)
        ElseIf p1 = "P(CUR)" Then
            bReadOnly = True
            Res = Params.ParamCURCode()
        ElseIf p1.StartsWith("CURDB(") OrElse p1.StartsWith("CURCR(") Then
            ' The row number sits between the 6-character prefix and the closing parenthesis:
            ' "CURDB(12)" has length 9, so Substring(6, 2) gives "12", and the cache key becomes
            ' "CURDB12".
            Dim arr As String
            If p1.StartsWith("CURDB(") Then
                arr = "CURDB"
            Else
                arr = "CURCR"
            End If
            bReadOnly = True
            ' A non-numeric row number, a reference to the current or a later row, or a missing
            ' cache entry each throws ASException.
            If IsNumeric(p1.Substring(6, p1.Length - 7)) Then
                If CInt(p1.Substring(6, p1.Length - 7)) >= rownum Then
                    Throw New ASException(p1 & " Invalid reference!")
                Else
                    If CachedStringValues.ContainsKey(arr & p1.Substring(6, p1.Length - 7)) Then
                        Res = CachedStringValues(arr & p1.Substring(6, p1.Length - 7))
                    Else
                        Throw New ASException(p1 & " Invalid pattern!")
                    End If

                End If
            Else
                Throw New ASException(p1 & " Invalid pattern!")
            End If
        Else
            ' An empty pattern leaves the currency empty and editable; any other literal is a
            ' fixed code.
            Res = p1.Trim
            If Res <> "" Then
                bReadOnly = True
            End If
        End If
        If CachedStringValues.ContainsKey(dbcr & rownum) Then
            CachedStringValues.Item(dbcr & rownum) = Res
        Else
            CachedStringValues.Add(dbcr & rownum, Res)
        End If
        Return Res
    End Function

    ''' <summary>
    ''' Returns a currency amount (IsNcc False) or an NCC amount (IsNcc True) and caches it as
    ''' SUMMACUR or SUMMANCC plus rownum. For NCC amounts, SummaCur and both currency codes decide
    ''' whether the amount is converted; RecalcValue lets a forced conversion override a literal
    ''' number. OldValue is accepted but not read.
    ''' </summary>
    Private Function evalSummaExpression(p1 As String, ByRef bReadOnly As Boolean, rownum As Integer, IsNcc As Boolean, Optional SummaCur As Decimal = 0, Optional CurCodeDb As String = Nothing, Optional CurCodeCr As String = Nothing, Optional RecalcValue As Boolean = False, Optional OldValue As Decimal = 0) As Decimal
        ' Missing currency codes count as NCC, so an amount called without currencies is treated
        ' as already national.
        If CurCodeDb Is Nothing Then
            CurCodeDb = MyBOS.NCC
        End If
        If CurCodeCr Is Nothing Then
            CurCodeCr = MyBOS.NCC
        End If

        Dim Res As Decimal
        If IsNothing(p1) Then
            p1 = ""
        End If
        p1 = p1.Trim
        p1 = p1.ToUpper
        p1 = p1.Replace(" ", "")
        ' Blank or "?"-prefixed amounts are editable; everything else, including formulas, is
        ' read-only.
        If p1.StartsWith("?") OrElse String.IsNullOrWhiteSpace(p1) Then
            bReadOnly = False
        Else
            bReadOnly = True
        End If
        ' Convertible case: "", "?", or a plain number in the NCC field. A currency amount here is
        ' always 0, and so is an NCC amount when SummaCur is 0; e.g. NCC pattern "500" with
        ' SummaCur 0 gives 0, not 500.
        If p1 = "?" OrElse p1 = "" OrElse (IsNumeric(p1) AndAlso IsNcc) Then
            If Not IsNcc OrElse SummaCur = 0 Then
                Res = 0
            Else
                ' Both sides are foreign currencies and conversion is forced: mismatched or empty
                ' codes give 0. When either code is the parameter currency, Params.ParamCourse is
                ' used, e.g. 100 × 400 = 40000; otherwise rates are looked up.
                If CurCodeDb <> MyBOS.NCC AndAlso CurCodeCr <> MyBOS.NCC AndAlso RecalcValue Then
                    If CurCodeDb <> CurCodeCr OrElse CurCodeDb = "" OrElse CurCodeCr = "" Then
                        Res = 0
                    ElseIf CurCodeDb = Params.ParamCURCode OrElse CurCodeCr = Params.ParamCURCode Then
                        Res = SummaCur * Params.ParamCourse
                    Else
                        Try
                            Dim ExchRA As Decimal = 1
                            Dim ExchRB As Decimal = 1
                            ' Because both codes are non-NCC here, the If picks CurCodeDb; the
                            ' result is SummaCur × ExchRA ÷ ExchRB for Params.ParamDate, e.g. 100
                            ' × 400 ÷ 1 = 40000. Lookup errors are rethrown as ASException with
                            ' the same message.
                            MyBOS.CS.GetExchangeRates(If(CurCodeDb = MyBOS.NCC, CurCodeCr, CurCodeDb), Params.ParamDate, ExchRA, ExchRB, Date.MinValue)
                            Res = SummaCur * ExchRA / ExchRB
                        Catch ex As Exception
                            Throw New ASException(ex.Message)
                        End Try
                    End If
                Else
                    ' Both sides in NCC: the NCC amount equals the currency amount.
                    If CurCodeDb = MyBOS.NCC AndAlso CurCodeCr = MyBOS.NCC Then
                        Res = SummaCur
                    ElseIf RecalcValue OrElse p1 = "" OrElse p1 = "?" Then
                        ' One side is foreign: conversion runs when forced or when the NCC cell is
                        ' blank or "?". cc is the non-NCC side; the parameter currency uses
                        ' ParamCourse, other codes use looked-up rates. Without forced conversion,
                        ' a numeric NCC pattern keeps its own value.
                        Try
                            Dim ExchRA As Decimal = 1
                            Dim ExchRB As Decimal = 1
                            Dim cc As String = If(CurCodeDb = MyBOS.NCC, CurCodeCr, CurCodeDb)
                            If cc <> Params.ParamCURCode AndAlso
                                cc <> MyBOS.NCC AndAlso cc <> "" Then
                                MyBOS.CS.GetExchangeRates(cc, Params.ParamDate, ExchRA, ExchRB, Date.MinValue)
                                Res = SummaCur * ExchRA / ExchRB
                            Else
                                Res = SummaCur * Params.ParamCourse
                            End If
                        Catch ex As Exception
                            Throw New ASException(ex.Message)
                        End Try
                    ElseIf IsNumeric(p1) Then
                        Res = CDec(p1)
                    Else
                        Res = 0
                    End If
                End If
            End If
        ElseIf p1.StartsWith("?") Then
            ' "?250" gives 250 and stays editable; a non-numeric remainder makes CDec throw.
            Res = CDec(p1.Substring(1, p1.Length - 1))
            bReadOnly = False
        ElseIf p1 = "P(SUMMACUR)" Then
            ' Parameter amounts are read straight from Params and are read-only.
            bReadOnly = True
            Res = Params.ParamSumCUR
        ElseIf p1 = "P(SUMMANC)" Then
            bReadOnly = True
            Res = Params.ParamSumNDE
        ElseIf IsNumeric(p1) Then
            Res = CDec(p1)
        Else
            ' Anything else is a formula: P(...) tokens are replaced with parameter values, then
            ' FormulaEngine evaluates it with the report dates, both caches and the current row,
            ' so it can reference earlier rows.
            p1 = SubstituteParamValues(p1)
            Dim fe As New FormulaEngine(MyBOS, DateBegin, DateEnd, CurrentDate, Params.ParamDate, CachedStringValues, CachedSummaValues, rownum)
            Res = CDec(fe.EvalSum(p1))
        End If
        ' Keying by IsNcc lets the currency and NCC amounts of one row coexist, e.g. "SUMMACUR3"
        ' and "SUMMANCC3".
        If CachedSummaValues.ContainsKey(If(IsNcc, "SUMMANCC", "SUMMACUR") & rownum) Then
            CachedSummaValues.Item(If(IsNcc, "SUMMANCC", "SUMMACUR") & rownum) = Res
        Else
            CachedSummaValues.Add(If(IsNcc, "SUMMANCC", "SUMMACUR") & rownum, Res)
        End If
        Return Res
    End Function

    ''' <summary>
    ''' Classifies one account expression after trimming, upper-casing and removing spaces, and
    ''' fills ParseResult. Passing -1 as CurrentRowNum disables the forward-reference check.
    ''' Unrecognised text is reported as Question_Account with ErrorText set to the normalised text
    ''' plus " Invalid pattern!", which the evaluator uses to trigger its cache lookup.
    ''' </summary>
    Public Shared Function ParseAccountExpression(p1 As String, CurrentRowNum As Integer, ParseResult As AccountPatternParseResult) As AccountPatternType
        Dim Res As AccountPatternType
        Dim tmp As String
        Dim FoundPattern As AccountPatternType = Nothing

        If IsNothing(p1) Then
            p1 = ""
        End If
        p1 = p1.Trim
        p1 = p1.ToUpper
        p1 = p1.Replace(" ", "")
        ' An empty cell is marked read-only and "?" editable, both with no suggested account.
        If p1 = "?" OrElse p1 = "" Then
            ParseResult.Account = ""
            ParseResult.IsReadOnly = (p1 = "")
            ParseResult.Rownum = 0
            ParseResult.RootAccount = ""
            Res = AccountPatternType.Question_Account
        ElseIf System.Text.RegularExpressions.Regex.IsMatch(p1, "^\?\w+$") Then
            ' "?4411" suggests 4411 but lets the user change it.
            tmp = p1.Substring(1, p1.Length - 1)
            ParseResult.Account = tmp
            ParseResult.IsReadOnly = False
            ParseResult.Rownum = 0
            ParseResult.RootAccount = ""
            Res = AccountPatternType.Question_Account
        ElseIf System.Text.RegularExpressions.Regex.IsMatch(p1, "^\w+\?$") Then
            ' "4411?" makes 4411 both the suggestion and the root account.
            ParseResult.Account = p1.Substring(0, p1.Length - 1)
            ParseResult.IsReadOnly = False
            ParseResult.Rownum = 0
            ParseResult.RootAccount = p1.Substring(0, p1.Length - 1)
            Res = AccountPatternType.Account_Question
        ElseIf System.Text.RegularExpressions.Regex.IsMatch(p1, "^DB\([0-9]+\)$") OrElse
                System.Text.RegularExpressions.Regex.IsMatch(p1, "^CR\([0-9]+\)$") Then
            ' The number sits between the 3-character prefix and the closing parenthesis: "DB(12)"
            ' has length 6, so Substring(3, 2) gives "12". With a real row number, a reference to
            ' the same or a later row is rejected, e.g. DB(3) in row 3.
            If p1.StartsWith("DB(") Then
                FoundPattern = AccountPatternType.DBRownum
            Else
                FoundPattern = AccountPatternType.CrRowNum
            End If
            ParseResult.IsReadOnly = True

            If CInt(p1.Substring(3, p1.Length - 4)) >= CurrentRowNum AndAlso CurrentRowNum <> -1 Then
                ParseResult.ErrorText = p1 & " Invalid reference!"
            Else
                ParseResult.Rownum = CInt(p1.Substring(3, p1.Length - 4))
            End If
            Res = FoundPattern
        ElseIf System.Text.RegularExpressions.Regex.IsMatch(p1, "^\w+$") Then
            ' \w matches letters, digits and underscore, so codes with dots or dashes do not reach
            ' this branch.
            ParseResult.Account = p1
            ParseResult.IsReadOnly = True
            Res = AccountPatternType.Account
        Else
            ParseResult.ErrorText = p1 & " Invalid pattern!"
            Res = AccountPatternType.Question_Account
        End If
        Return Res
    End Function

    ''' <summary>
    ''' Partner counterpart of ParseAccountExpression with PRDB(n) and PRCR(n) references. An empty
    ''' cell counts as a fixed, empty partner rather than a prompt, and there is no root-account
    ''' form.
    ''' </summary>
    Public Shared Function ParsePartnerExpression(p1 As String, CurrentRowNum As Integer, ParseResult As PartnerPatternParseResult) As PartnerPatternType
        Dim Res As PartnerPatternType
        Dim tmp As String
        Dim FoundPattern As PartnerPatternType = Nothing


        If IsNothing(p1) Then
            p1 = ""
        End If
        p1 = p1.Trim
        p1 = p1.ToUpper
        p1 = p1.Replace(" ", "")
        If p1 = "?" Then
            ParseResult.Partner = ""
            ParseResult.IsReadOnly = False
            ParseResult.Rownum = 0
            Res = PartnerPatternType.Question_Partner
        ElseIf System.Text.RegularExpressions.Regex.IsMatch(p1, "^\?\w+$") Then
            tmp = p1.Substring(1, p1.Length - 1)
            ParseResult.Partner = tmp
            ParseResult.IsReadOnly = False
            ParseResult.Rownum = 0
            Res = PartnerPatternType.Question_Partner
        ElseIf System.Text.RegularExpressions.Regex.IsMatch(p1, "^PRDB\([0-9]+\)$") OrElse
                System.Text.RegularExpressions.Regex.IsMatch(p1, "^PRCR\([0-9]+\)$") Then
            ' Prefix "PRDB(" is 5 characters: "PRDB(7)" has length 7, so Substring(5, 1) gives
            ' "7".
            If p1.StartsWith("PRDB(") Then
                FoundPattern = PartnerPatternType.PRDBRownum
            Else
                FoundPattern = PartnerPatternType.PRCrRowNum
            End If
            ParseResult.IsReadOnly = True

            If CInt(p1.Substring(5, p1.Length - 6)) >= CurrentRowNum AndAlso CurrentRowNum <> -1 Then
                ParseResult.ErrorText = p1 & " Invalid reference!"
            Else
                ParseResult.Rownum = CInt(p1.Substring(5, p1.Length - 6))
            End If
            Res = FoundPattern

        ElseIf System.Text.RegularExpressions.Regex.IsMatch(p1, "^\w+$") OrElse p1 = "" Then
            ' Both a \w code and an empty cell give the Partner type with IsReadOnly True.
            ParseResult.Partner = p1
            ParseResult.IsReadOnly = True
            Res = PartnerPatternType.Partner
        Else
            ParseResult.ErrorText = p1 & " Invalid pattern!"
            Res = PartnerPatternType.Question_Partner
        End If
        Return Res
    End Function

    ''' <summary>
    ''' Currency classifier that follows the account rules, with an extra ParamCur type for P(CUR),
    ''' whose CurCode is left empty for the caller to fill from parameters. Blank gives read-only
    ''' Question_Cur, and "?" gives editable Question_Cur.
    ''' </summary>
    Public Shared Function ParseCurExpression(p1 As String, CurrentRowNum As Integer, ParseResult As CurPatternParseResult) As CurPatternType
        Dim Res As CurPatternType
        Dim tmp As String
        Dim FoundPattern As CurPatternType = Nothing

        If IsNothing(p1) Then
            p1 = ""
        End If
        p1 = p1.Trim
        p1 = p1.ToUpper
        p1 = p1.Replace(" ", "")
        If p1 = "?" OrElse p1 = "" Then
            ParseResult.CurCode = ""
            ParseResult.IsReadOnly = (p1 = "")
            ParseResult.Rownum = 0
            Res = CurPatternType.Question_Cur
        ElseIf p1 = "P(CUR)" Then
            ParseResult.CurCode = ""
            ParseResult.IsReadOnly = True
            ParseResult.Rownum = 0
            Res = CurPatternType.ParamCur

        ElseIf System.Text.RegularExpressions.Regex.IsMatch(p1, "^\?\w+$") Then
            tmp = p1.Substring(1, p1.Length - 1)
            ParseResult.CurCode = tmp
            ParseResult.IsReadOnly = False
            ParseResult.Rownum = 0
            Res = CurPatternType.Question_Cur
        ElseIf System.Text.RegularExpressions.Regex.IsMatch(p1, "^CURDB\([0-9]+\)$") OrElse
                System.Text.RegularExpressions.Regex.IsMatch(p1, "^CURCR\([0-9]+\)$") Then
            ' Prefix "CURDB(" is 6 characters: "CURDB(4)" has length 8, so Substring(6, 1) gives
            ' "4".
            If p1.StartsWith("CURDB(") Then
                FoundPattern = CurPatternType.CURDBRownum
            Else
                FoundPattern = CurPatternType.CURCRRowNum
            End If
            ParseResult.IsReadOnly = True

            If CInt(p1.Substring(6, p1.Length - 7)) >= CurrentRowNum AndAlso CurrentRowNum <> -1 Then
                ParseResult.ErrorText = p1 & " Invalid reference!"
            Else
                ParseResult.Rownum = CInt(p1.Substring(6, p1.Length - 7))
            End If
            Res = FoundPattern
        ElseIf System.Text.RegularExpressions.Regex.IsMatch(p1, "^\w+$") Then
            ParseResult.CurCode = p1
            ParseResult.IsReadOnly = True
            Res = CurPatternType.CurCode
        Else
            ParseResult.ErrorText = p1 & " Invalid pattern!"
            Res = CurPatternType.Question_Cur
        End If
        Return Res
    End Function


    ''' <summary>
    ''' Analytic classifier shared by both analytic groups: AN1 and AN2 references match the same
    ''' regex pair, and the prefix picks one of four reference types. Blank text is a fixed, empty
    ''' analytic, as for partners.
    ''' </summary>
    Public Shared Function ParseAnalyticExpression(p1 As String, CurrentRowNum As Integer, ParseResult As AnalyticPatternParseResult) As AnalyticPatternType
        Dim Res As AnalyticPatternType
        Dim tmp As String
        Dim FoundPattern As AnalyticPatternType = Nothing

        If IsNothing(p1) Then
            p1 = ""
        End If
        p1 = p1.Trim
        p1 = p1.ToUpper
        p1 = p1.Replace(" ", "")
        If p1 = "?" Then
            ParseResult.Analytic = ""
            ParseResult.IsReadOnly = False
            ParseResult.Rownum = 0
            Res = AnalyticPatternType.Question_Analitc
        ElseIf System.Text.RegularExpressions.Regex.IsMatch(p1, "^\?\w+$") Then
            tmp = p1.Substring(1, p1.Length - 1)
            ParseResult.Analytic = tmp
            ParseResult.IsReadOnly = False
            ParseResult.Rownum = 0
            Res = AnalyticPatternType.Question_Analitc
        ElseIf System.Text.RegularExpressions.Regex.IsMatch(p1, "^AN[1-2]DB\([0-9]+\)$") OrElse
                System.Text.RegularExpressions.Regex.IsMatch(p1, "^AN[1-2]CR\([0-9]+\)$") Then
            ' Each prefix such as "AN2CR(" is 6 characters, so "AN2CR(10)" (length 9) yields
            ' Substring(6, 2) = "10".
            If p1.StartsWith("AN1DB(") Then
                FoundPattern = AnalyticPatternType.AN1DBRownum
            ElseIf p1.StartsWith("AN2DB(") Then
                FoundPattern = AnalyticPatternType.AN2DBRownum
            ElseIf p1.StartsWith("AN1CR(") Then
                FoundPattern = AnalyticPatternType.AN1CRRownum
            Else
                FoundPattern = AnalyticPatternType.AN2CRRownum
            End If
            ParseResult.IsReadOnly = True
            Dim rnum As Integer = CInt(p1.Substring(6, p1.Length - 7))
            If rnum >= CurrentRowNum AndAlso CurrentRowNum <> -1 Then
                ParseResult.ErrorText = p1 & " Invalid reference!"
            Else
                ParseResult.Rownum = rnum
            End If
            Res = FoundPattern

        ElseIf System.Text.RegularExpressions.Regex.IsMatch(p1, "^\w+$") OrElse p1 = "" Then
            ParseResult.Analytic = p1
            ParseResult.IsReadOnly = True
            Res = AnalyticPatternType.Analytic
        Else
            ParseResult.ErrorText = p1 & " Invalid pattern!"
            Res = AnalyticPatternType.Question_Analitc
        End If
        Return Res
    End Function

End Class
