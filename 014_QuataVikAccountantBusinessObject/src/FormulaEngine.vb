' Evaluates accounting formula functions for a Flee expression context whose owner is this object,
' so formula text can call the remainder and turnover functions by name. Each public function
' reads its optional trailing arguments (dates, currency code) and turns them into a query date or
' date range through GetStartDate or GetLastDate. It then hands off to a private aggregator that
' splits a comma-separated list of account codes. Each code is looked up in the account cache: a
' leaf account is queried through BOS.CS, and a non-leaf account is summed over its leaf accounts.
' Results are memoised in per-instance dictionaries until CleanDict runs, so the engine must be
' cleaned or rebuilt whenever ledger data may have changed.
Imports QuataVik.Accountant.Objects
Imports QuataVik.Accountant.BusinessObjects.DirectoriesTableAdapters
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports DevExpress.Utils
Imports DevExpress.Data
Imports Ciloci.Flee
Imports Ciloci.Flee.CalcEngine
Imports system.Globalization
<ClassInterface(ClassInterfaceType.AutoDual)>
<ComVisible(True)>
Partial Public Class FormulaEngine

    Property DateFirst() As Date
    Property DateLast() As Date
    ''' <summary>
    ''' Set only by the constructor, with defaults of 1 and 2 when the caller omits them.
    ''' </summary>
    Property RoundRate() As Decimal
    Property Precision() As Integer

    ''' <summary>
    ''' isnull turns a NULL fEXPRESSION column into an empty string; it does not help when no row
    ''' matches the code.
    ''' </summary>
    Private Const FormulaExprSql As String = " SELECT isnull(fEXPRESSION,'') as Expression FROM FORMULAS WHERE fCODE = @Code "

    Private Const CommaDelimiter As String = ","
    ''' <summary>
    ''' Keeps the parts of a cache key apart, so account "1" with currency "23" and account "12"
    ''' with currency "3" build different keys.
    ''' </summary>
    Private Const ColKeyDelimiter As String = "||"

    ''' <summary>
    ''' Flee context created by InitScriptControl; the constructor calls it last, after the caches
    ''' exist.
    ''' </summary>
    Private Property SC() As ExpressionContext

    Private Sub InitScriptControl()
        ' Passing Me as the owner lets formula text call this object's members directly, for
        ' example RemCr("2211").
        SC = New ExpressionContext(Me)
        ' NonPublic is added so expressions can reach private members of the owner as well as
        ' public ones.
        SC.Options.OwnerMemberAccess = BindingFlags.Public Or BindingFlags.NonPublic
        ' Invariant parse culture and the '.' separator make "1.5" parse the same way whatever the
        ' machine's regional settings are.
        SC.Options.ParseCulture = CultureInfo.InvariantCulture


        With SC.ParserOptions
            ' With this set, ".5" is rejected and must be written as "0.5".
            .RequireDigitsBeforeDecimalPoint = True
            .DecimalSeparator = "."c
        End With

        ' Integer literals such as 2 stay integers; only literals with a decimal point become
        ' Double.
        SC.Options.IntegersAsDoubles = False
        SC.Options.RealLiteralDataType = RealLiteralDataType.Double
        ' Member names match without regard to case, so "remcr" resolves to RemCr; string
        ' comparisons inside expressions also ignore case, using the current culture.
        SC.Options.CaseSensitive = False
        SC.Options.StringComparison = StringComparison.CurrentCultureIgnoreCase
    End Sub
    ''' <summary>
    ''' Order matters: the fields are set first, then Initialize creates the caches, then the
    ''' expression context is built. IsCallingFromPattern starts False, so date-less remainder calls
    ''' go through GetLastDate.
    ''' </summary>
    Public Sub New(ByVal BOS As BusinessObjectsServer, ByVal DateBegin As Date,
                   ByVal DateEnd As Date, Optional ByVal RoundRate As Decimal = 1, Optional ByVal Precision As Integer = 2)
        Me.BOS = BOS
        Me.IsCallingFromPattern = False
        Me.DateFirst = DateBegin
        Me.DateLast = DateEnd
        Me.RoundRate = RoundRate
        Me.Precision = Precision
        Initialize()
        InitScriptControl()
    End Sub

    ''' <summary>
    ''' Supplies the SQL connection, the account cache (Cache.Accounts) and the CS object that
    ''' performs the remainder and turnover queries.
    ''' </summary>
    Protected BOS As BusinessObjectsServer

    ''' <summary>
    ''' Remainders are memoised under keys of the form "Rem||account||date||currency" and turnovers
    ''' under "Turn||account||start||end||currency". Node and leaf lookups share these dictionaries.
    ''' </summary>
    Private DictForPreventDoubleCalcAccountRemain As Dictionary(Of String, RemainsCurrAndNCC)
    Private DictForPreventDoubleCalcAccountTurn As Dictionary(Of String, TurnOversCurrAndNCC)
    Private DictForPreventDoubleCalcAccountTurnDbCr As Dictionary(Of String, TurnOversDbCrCurrAndNCC)
    Private DictForPreventDoubleCalcMTRemTurn As Dictionary(Of String, Decimal)

    Private Sub Initialize()
        CleanDict()
    End Sub

    ''' <summary>
    ''' Replaces all four dictionaries with new empty ones. The keys hold nothing about ledger
    ''' state, so until this runs, a repeated call with the same account, dates and currency returns
    ''' the first computed value.
    ''' </summary>
    Public Sub CleanDict()
        DictForPreventDoubleCalcAccountRemain = New Dictionary(Of String, RemainsCurrAndNCC)
        DictForPreventDoubleCalcAccountTurn = New Dictionary(Of String, TurnOversCurrAndNCC)
        DictForPreventDoubleCalcAccountTurnDbCr = New Dictionary(Of String, TurnOversDbCrCurrAndNCC)
        DictForPreventDoubleCalcMTRemTurn = New Dictionary(Of String, Decimal)
    End Sub
    ''' <summary>
    ''' ExecuteScalar returns the first column of the first row for the given formula code on the
    ''' engine's shared connection.
    ''' </summary>
    Private Function GetFormulaText(ByVal Code As String) As String
        Dim Result As String = ""
        Using CMD As New SqlClient.SqlCommand
            CMD.Connection = BOS.Connection
            CMD.CommandText = FormulaExprSql
            With CMD
                ' The parameter is declared as NVarChar with length 20.
                .Parameters.Add("@Code", SqlDbType.NVarChar, 20).Value = Code
                Result = CStr(.ExecuteScalar)
            End With
        End Using
        Return Result
    End Function

#Region "Remains"

    ''' <summary>
    ''' The Decimal sum is widened to Double for the return, then marshalled to COM as a Double
    ''' (R8).
    ''' </summary>
    Public Function RemCr(ByVal SyntAccounts As String, ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double
        ' Arr(0) is the optional date and Arr(1) the optional currency code; missing or Nothing
        ' entries leave a Nothing date and an empty currency. CDate throws when Arr(0) cannot be
        ' converted. The IsNothing check covers callers that pass Nothing in place of the array.
        Dim PDate As Object = Nothing
        Dim CurrCode As String = ""
        If IsNothing(Arr) = False Then
            If UBound(Arr) >= 0 AndAlso IsNothing(Arr(0)) = False Then
                PDate = CDate(Arr(0))
            End If
            If UBound(Arr) >= 1 AndAlso IsNothing(Arr(1)) = False Then
                CurrCode = CStr(Arr(1))
            End If
        End If
        Dim mPDate As Date
        ' In pattern mode, a call without a date uses the engine's current date instead of the end
        ' date resolved by GetLastDate.
        If Me.IsCallingFromPattern AndAlso IsNothing(PDate) Then
            mPDate = mCurrentDate
        Else
            mPDate = GetLastDate(PDate)
        End If
        ' IsNCC True selects the RemainNCC amount; IsDebit False takes its credit part.
        Return SyntAccountRemains(True, False, SyntAccounts, mPDate, CurrCode)
    End Function
    ''' <summary>
    ''' Same argument handling as RemCr, but it returns the debit part of the remainder.
    ''' </summary>
    Public Function RemDb(ByVal SyntAccounts As String, ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double
        Dim PDate As Object = Nothing
        Dim CurrCode As String = ""
        If IsNothing(Arr) = False Then
            If UBound(Arr) >= 0 AndAlso IsNothing(Arr(0)) = False Then
                PDate = CDate(Arr(0))
            End If
            If UBound(Arr) >= 1 AndAlso IsNothing(Arr(1)) = False Then
                CurrCode = CStr(Arr(1))
            End If
        End If
        Dim mPDate As Date
        If Me.IsCallingFromPattern AndAlso IsNothing(PDate) Then
            mPDate = mCurrentDate
        Else
            mPDate = GetLastDate(PDate)
        End If
        Return SyntAccountRemains(True, True, SyntAccounts, mPDate, CurrCode)
    End Function
    ''' <summary>
    ''' The currency is a required first argument and only the date is optional. There is no
    ''' pattern-mode fallback, so the date always comes from GetLastDate, and IsNCC False selects
    ''' the RemainCurr amount.
    ''' </summary>
    Public Function CurRemCr(ByVal CurrCode As String, ByVal SyntAccounts As String, ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double
        Dim PDate As Object = Nothing
        If IsNothing(Arr) = False AndAlso UBound(Arr) >= 0 AndAlso IsNothing(Arr(0)) = False Then
            PDate = CDate(Arr(0))
        End If
        Dim mPDate As Date = GetLastDate(PDate)
        Return SyntAccountRemains(False, False, SyntAccounts, mPDate, CurrCode)
    End Function
    Public Function CurRemDb(ByVal CurrCode As String, ByVal SyntAccounts As String, ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double
        Dim PDate As Object = Nothing
        If IsNothing(Arr) = False AndAlso UBound(Arr) >= 0 AndAlso IsNothing(Arr(0)) = False Then
            PDate = CDate(Arr(0))
        End If
        Dim mPDate As Date = GetLastDate(PDate)
        Return SyntAccountRemains(False, True, SyntAccounts, mPDate, CurrCode)
    End Function
    ''' <summary>
    ''' Opening balance: the remainder is taken one day before the date GetStartDate yields. A
    ''' period starting on the first of a month therefore queries the last day of the previous
    ''' month.
    ''' </summary>
    Public Function RemCrS(ByVal SyntAccounts As String, ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double
        Dim PDate As Object = Nothing
        Dim CurrCode As String = ""
        If IsNothing(Arr) = False Then
            If UBound(Arr) >= 0 AndAlso IsNothing(Arr(0)) = False Then
                PDate = CDate(Arr(0))
            End If
            If UBound(Arr) >= 1 AndAlso IsNothing(Arr(1)) = False Then
                CurrCode = CStr(Arr(1))
            End If
        End If
        Dim mPDate As Date = GetStartDate(PDate)
        Return SyntAccountRemains(True, False, SyntAccounts, mPDate.AddDays(-1), CurrCode)
    End Function
    Public Function RemDbS(ByVal SyntAccounts As String, ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double
        Dim PDate As Object = Nothing
        Dim CurrCode As String = ""
        If IsNothing(Arr) = False Then
            If UBound(Arr) >= 0 AndAlso IsNothing(Arr(0)) = False Then
                PDate = CDate(Arr(0))
            End If
            If UBound(Arr) >= 1 AndAlso IsNothing(Arr(1)) = False Then
                CurrCode = CStr(Arr(1))
            End If
        End If
        Dim mPDate As Date = GetStartDate(PDate)
        Return SyntAccountRemains(True, True, SyntAccounts, mPDate.AddDays(-1), CurrCode)
    End Function
    ''' <summary>
    ''' The currency-first counterpart of RemCrS. It reads the RemainCurr amount at the day before
    ''' the start date.
    ''' </summary>
    Public Function CurRemCrS(ByVal CurrCode As String, ByVal SyntAccounts As String, ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double
        Dim PDate As Object = Nothing
        If IsNothing(Arr) = False AndAlso UBound(Arr) >= 0 AndAlso IsNothing(Arr(0)) = False Then
            PDate = CDate(Arr(0))
        End If
        Dim mPDate As Date = GetStartDate(PDate)
        Return SyntAccountRemains(False, False, SyntAccounts, mPDate.AddDays(-1), CurrCode)
    End Function
    Public Function CurRemDbS(ByVal CurrCode As String, ByVal SyntAccounts As String, ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double
        Dim PDate As Object = Nothing
        If IsNothing(Arr) = False AndAlso UBound(Arr) >= 0 AndAlso IsNothing(Arr(0)) = False Then
            PDate = CDate(Arr(0))
        End If
        Dim mPDate As Date = GetStartDate(PDate)
        Return SyntAccountRemains(False, True, SyntAccounts, mPDate.AddDays(-1), CurrCode)
    End Function
    '<summary>Վերցվում են բարդ հաշիվների համար՝ կազմվածը  պարզ հաշիվներից</summary>   
    Private Function SyntAccountRemains(ByVal IsNCC As Boolean, ByVal IsDebit As Boolean, ByVal SyntAccounts As String, ByVal RemDate As Date,
                                        ByVal CurrCode As String) As Decimal
        '<param name="SyntAccounts">հաշվի կոդը</param>
        '<param name="RemDate">մնցորդի ամսաթիվը</param>
        Dim Result As Decimal = 0
        ' These two locals receive the two parts that SplitRem produces from one amount. Despite
        ' their names, the first is added for debit requests and the second for credit requests.
        Dim _RemainCurr As Decimal = 0
        Dim _RemainNCC As Decimal = 0
        ' Only the whole string is trimmed, so in "2211, 2212" the second code keeps its leading
        ' space.
        Dim SyntAccountArr() As String = Strings.Split(SyntAccounts.Trim, CommaDelimiter)
        Dim _Rem As RemainsCurrAndNCC
        For Idx = 0 To SyntAccountArr.Length - 1
            'Հաշվարկում ենք առանձին պարզ հաշվի տողի մնացորդը
            _Rem = GetSyntAccountRemainByNode(SyntAccountArr(Idx), CurrCode, RemDate)
            ' The chosen amount (NCC or currency) is split according to the account type stored
            ' with the remainder. For a non-leaf code, that is the parent's type applied to the
            ' summed leaf balances.
            If IsNCC Then
                BOS.CS().SplitRem(_Rem.RemainNCC, _RemainCurr, _RemainNCC, _Rem.SyntAccountType)
            Else
                BOS.CS().SplitRem(_Rem.RemainCurr, _RemainCurr, _RemainNCC, _Rem.SyntAccountType)
            End If
            If IsDebit Then
                Result += _RemainCurr
            Else
                Result += _RemainNCC
            End If
        Next
        Return Result
    End Function
    '<summary>Վերցվում են պարզ հաշիվների համար կամ բարդ հաշվի տերևի համար</summary>
    '<param name="SyntAccount">Հաշվի կոդը</param>   
    Private Function GetSyntAccountRemainByNode(ByVal SyntAccount As String, ByVal CurrCode As String, ByVal RemDate As Date) As RemainsCurrAndNCC
        '<param name="RemDate">մնցորդի ամսաթիվը</param>
        Dim Key = "Rem" & ColKeyDelimiter & SyntAccount & ColKeyDelimiter & RemDate & ColKeyDelimiter & CurrCode
        ' A cache hit returns at once. Otherwise a leaf code is delegated to
        ' GetSyntAccountRemainByLeaf, which caches under the same key format, and a non-leaf code
        ' is summed over its leaves.
        If DictForPreventDoubleCalcAccountRemain.ContainsKey(Key) = False Then
            Dim _Acc = BOS.Cache.Accounts.GetAccountByCode(SyntAccount, True)
            If IsNothing(_Acc) = False Then
                If _Acc.Leaf = True Then
                    Return GetSyntAccountRemainByLeaf(SyntAccount, RemDate, CurrCode, _Acc.Type)
                Else
                    Dim ResultCurr As Decimal = 0, ResultNCC As Decimal = 0, _Rem As RemainsCurrAndNCC
                    ' Each leaf row returned by GetList for this code and currency is fetched and
                    ' cached individually, so a later direct request for one of those leaves is a
                    ' cache hit.
                    For Each SyntAccountRow In BOS.Cache.Accounts.GetList(ChartOfAccountsNodeType.Leaf, ChartOfAccountsPartnerIdentType.All, SyntAccount, CurrCode, False, True)
                        _Rem = GetSyntAccountRemainByLeaf(SyntAccountRow.Acc, RemDate, CurrCode, SyntAccountRow.Type)
                        ResultCurr += _Rem.RemainCurr
                        ResultNCC += _Rem.RemainNCC
                    Next
                    _Rem = New RemainsCurrAndNCC
                    _Rem.RemainCurr = ResultCurr
                    _Rem.RemainNCC = ResultNCC
                    ' The aggregate carries the non-leaf account's own type, not the types of its
                    ' leaves.
                    _Rem.SyntAccountType = _Acc.Type
                    DictForPreventDoubleCalcAccountRemain.Add(Key, _Rem)
                    Return _Rem
                End If
            Else
                ' An unknown code yields an empty result that is not cached, so every later
                ' request for it repeats the cache lookup.
                Return New RemainsCurrAndNCC
            End If
        Else
            Return DictForPreventDoubleCalcAccountRemain(Key)
        End If
    End Function

    '<summary>Վերցվում է միայն պարզ հաշվի համար</summary>
    '<param name="SyntAccount">Հաշվի կոդը</param>   
    Private Function GetSyntAccountRemainByLeaf(ByVal SyntAccount As String, ByVal RemDate As Date, ByVal CurrCode As String, ByVal SyntAccountType As String) As RemainsCurrAndNCC
        '<param name="RemDate">մնցորդի ամսաթիվը</param>
        '<param name="CurrCode">արժույթի կոդը</param>
        Dim Key = "Rem" & ColKeyDelimiter & SyntAccount & ColKeyDelimiter & (RemDate) & ColKeyDelimiter & (CurrCode)
        ' GetRemByAccount fills RemCurr and RemNCC by reference. The value is stored together with
        ' the account type that SyntAccountRemains later passes to SplitRem.
        If DictForPreventDoubleCalcAccountRemain.ContainsKey(Key) = False Then
            Dim RemCurr As Decimal = 0, RemNCC As Decimal = 0
            BOS.CS.GetRemByAccount(SyntAccount, CurrCode, RemDate, RemCurr, RemNCC)
            Dim _Rem As New RemainsCurrAndNCC
            _Rem.RemainCurr = RemCurr
            _Rem.RemainNCC = RemNCC
            _Rem.SyntAccountType = SyntAccountType
            DictForPreventDoubleCalcAccountRemain.Add(Key, _Rem)
        End If
        Return DictForPreventDoubleCalcAccountRemain(Key)
    End Function

#End Region

#Region "TurnOvers"
    ''' <summary>
    ''' Arr(0) is the start date, Arr(1) the end date and Arr(2) the currency code. The start is
    ''' resolved through GetStartDate and the end through GetLastDate, and the result is the NCC
    ''' credit turnover.
    ''' </summary>
    Public Function TurnCr(ByVal SyntAccounts As String, ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double
        Dim PStartDate As Object = Nothing
        Dim PEndDate As Object = Nothing

        Dim CurrCode As String = ""
        If IsNothing(Arr) = False Then
            If UBound(Arr) >= 0 AndAlso IsNothing(Arr(0)) = False Then
                PStartDate = CDate(Arr(0))
            End If
            If UBound(Arr) >= 1 AndAlso IsNothing(Arr(1)) = False Then
                PEndDate = CDate(Arr(1))
            End If
            If UBound(Arr) >= 2 AndAlso IsNothing(Arr(2)) = False Then
                CurrCode = CStr(Arr(2))
            End If
        End If
        Dim mPStartDate As Date = GetStartDate(PStartDate)
        Dim mPEndDate As Date = GetLastDate(PEndDate)
        Return SyntAccountTurnOvers(True, False, SyntAccounts, mPStartDate, mPEndDate, CurrCode)
    End Function
    ''' <summary>
    ''' Same arguments as TurnCr; it returns the NCC debit turnover.
    ''' </summary>
    Public Function TurnDb(ByVal SyntAccounts As String, ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double
        Dim PStartDate As Object = Nothing
        Dim PEndDate As Object = Nothing

        Dim CurrCode As String = ""
        If IsNothing(Arr) = False Then
            If UBound(Arr) >= 0 AndAlso IsNothing(Arr(0)) = False Then
                PStartDate = CDate(Arr(0))
            End If
            If UBound(Arr) >= 1 AndAlso IsNothing(Arr(1)) = False Then
                PEndDate = CDate(Arr(1))
            End If
            If UBound(Arr) >= 2 AndAlso IsNothing(Arr(2)) = False Then
                CurrCode = CStr(Arr(2))
            End If
        End If
        Dim mPStartDate As Date = GetStartDate(PStartDate)
        Dim mPEndDate As Date = GetLastDate(PEndDate)
        Return SyntAccountTurnOvers(True, True, SyntAccounts, mPStartDate, mPEndDate, CurrCode)
    End Function
    ''' <summary>
    ''' The currency is a required first argument, followed by the optional start and end dates; the
    ''' result is CreditTurnCurr summed over the codes.
    ''' </summary>
    Public Function CurTurnCr(ByVal CurrCode As String, ByVal SyntAccounts As String, ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double
        Dim PStartDate As Object = Nothing
        Dim PEndDate As Object = Nothing
        If IsNothing(Arr) = False Then
            If UBound(Arr) >= 0 AndAlso IsNothing(Arr(0)) = False Then
                PStartDate = CDate(Arr(0))
            End If
            If UBound(Arr) >= 1 AndAlso IsNothing(Arr(1)) = False Then
                PEndDate = CDate(Arr(1))
            End If
        End If
        Dim mPStartDate As Date = GetStartDate(PStartDate)
        Dim mPEndDate As Date = GetLastDate(PEndDate)
        Return SyntAccountTurnOvers(IsNCC:=False, IsDebit:=False, SyntAccounts:=SyntAccounts, StartDate:=mPStartDate, EndDate:=mPEndDate, CurrCode:=CurrCode)
    End Function
    ''' <summary>
    ''' Currency-first form that returns DebitTurnCurr summed over the codes.
    ''' </summary>
    Public Function CurTurnDb(ByVal CurrCode As String, ByVal SyntAccounts As String, ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double
        Dim PStartDate As Object = Nothing
        Dim PEndDate As Object = Nothing
        If IsNothing(Arr) = False Then
            If UBound(Arr) >= 0 AndAlso IsNothing(Arr(0)) = False Then
                PStartDate = CDate(Arr(0))
            End If
            If UBound(Arr) >= 1 AndAlso IsNothing(Arr(1)) = False Then
                PEndDate = CDate(Arr(1))
            End If
        End If
        Dim mPStartDate As Date = GetStartDate(PStartDate)
        Dim mPEndDate As Date = GetLastDate(PEndDate)
        Return SyntAccountTurnOvers(IsNCC:=False, IsDebit:=True, SyntAccounts:=SyntAccounts, StartDate:=mPStartDate, EndDate:=mPEndDate, CurrCode:=CurrCode)
    End Function

    '<summary>Վերցվում են բարդ հաշիվների համար՝ կազմվածը պարզ հաշիվներից</summary>   
    Private Function SyntAccountTurnOvers(ByVal IsNCC As Boolean, ByVal IsDebit As Boolean, ByVal SyntAccounts As String, ByVal StartDate As Date,
                                          ByVal EndDate As Date, ByVal CurrCode As String) As Decimal
        '<param name="SyntAccounts">հաշվի կոդը</param>
        Dim Result As Decimal = 0
        ' Unlike remainders, turnovers are not split by account type: one of the four stored
        ' fields is picked directly. For codes "2211,2212" whose DebitTurnNCC values are 100 and
        ' 50, TurnDb returns 150.
        Dim _Turn As Decimal
        Dim SyntAccountArr() As String = Strings.Split(SyntAccounts.Trim, CommaDelimiter)
        Dim TurnOv As TurnOversCurrAndNCC
        For Idx = 0 To SyntAccountArr.Length - 1
            TurnOv = GetSyntAccountTurnByNode(SyntAccountArr(Idx), CurrCode, StartDate, EndDate)
            If IsNCC Then
                If IsDebit Then
                    _Turn = TurnOv.DebitTurnNCC
                Else
                    _Turn = TurnOv.CreditTurnNCC
                End If
            Else
                If IsDebit Then
                    _Turn = TurnOv.DebitTurnCurr
                Else
                    _Turn = TurnOv.CreditTurnCurr
                End If
            End If
            Result += _Turn
        Next
        Return Result
    End Function
    ''' <summary>
    ''' The key includes both dates, so the same account over two different ranges is cached under
    ''' two separate entries.
    ''' </summary>
    Private Function GetSyntAccountTurnByNode(ByVal SyntAccount As String, ByVal CurrCode As String, ByVal StartDate As Date,
                                              ByVal EndDate As Date) As TurnOversCurrAndNCC
        Dim Key = "Turn" & ColKeyDelimiter & SyntAccount & ColKeyDelimiter & StartDate & ColKeyDelimiter & EndDate & ColKeyDelimiter & CurrCode
        If DictForPreventDoubleCalcAccountTurn.ContainsKey(Key) = False Then
            Dim _Acc = BOS.Cache.Accounts.GetAccountByCode(SyntAccount, True)
            If IsNothing(_Acc) = False Then
                If _Acc.Leaf Then
                    ' The leaf path caches inside GetSyntAccountTurnOverByLeaf under an identical
                    ' key, so both paths share one entry.
                    Return GetSyntAccountTurnOverByLeaf(SyntAccount, StartDate, EndDate, CurrCode)
                Else
                    Dim ResultDebitCurr As Decimal = 0, ResultCreditCurr As Decimal = 0
                    Dim ResultDebitNCC As Decimal = 0, ResultCreditNCC As Decimal = 0
                    Dim _TurnOvers As TurnOversCurrAndNCC
                    ' All four turnover fields are summed across the leaves, so one cached
                    ' aggregate serves debit and credit requests in both NCC and currency.
                    For Each SyntAccountRow In BOS.Cache.Accounts.GetList(ChartOfAccountsNodeType.Leaf, ChartOfAccountsPartnerIdentType.All, SyntAccount, CurrCode, False, True)
                        _TurnOvers = GetSyntAccountTurnOverByLeaf(SyntAccountRow.Acc, StartDate, EndDate, CurrCode)
                        ResultDebitCurr += _TurnOvers.DebitTurnCurr
                        ResultCreditCurr += _TurnOvers.CreditTurnCurr
                        ResultDebitNCC += _TurnOvers.DebitTurnNCC
                        ResultCreditNCC += _TurnOvers.CreditTurnNCC
                    Next
                    _TurnOvers = New TurnOversCurrAndNCC
                    _TurnOvers.DebitTurnCurr = ResultDebitCurr
                    _TurnOvers.CreditTurnCurr = ResultCreditCurr
                    _TurnOvers.DebitTurnNCC = ResultDebitNCC
                    _TurnOvers.CreditTurnNCC = ResultCreditNCC
                    DictForPreventDoubleCalcAccountTurn.Add(Key, _TurnOvers)
                    Return _TurnOvers
                End If
            Else
                ' An unknown code yields an empty turnover that is not cached.
                Return New TurnOversCurrAndNCC
            End If
        Else
            Return DictForPreventDoubleCalcAccountTurn(Key)
        End If
    End Function
    ''' <summary>
    ''' GetTurnByAccount fills the four turnover values by reference; the result is cached before
    ''' being read back from the dictionary.
    ''' </summary>
    Private Function GetSyntAccountTurnOverByLeaf(ByVal SyntAccount As String, ByVal StartDate As Date, ByVal EndDate As Date, ByVal CurrCode As String) As TurnOversCurrAndNCC
        Dim Key = "Turn" & ColKeyDelimiter & SyntAccount & ColKeyDelimiter & StartDate & ColKeyDelimiter & EndDate & ColKeyDelimiter & CurrCode
        If DictForPreventDoubleCalcAccountTurn.ContainsKey(Key) = False Then
            Dim DebitTurnCurr As Decimal = 0, CreditTurnCurr As Decimal = 0
            Dim DebitTurnNCC As Decimal = 0, CreditTurnNCC As Decimal = 0
            BOS.CS.GetTurnByAccount(SyntAccount, CurrCode, StartDate, EndDate, DebitTurnCurr, CreditTurnCurr,
                                    DebitTurnNCC, CreditTurnNCC)
            Dim _Turn As New TurnOversCurrAndNCC
            _Turn.DebitTurnCurr = DebitTurnCurr
            _Turn.CreditTurnCurr = CreditTurnCurr
            _Turn.DebitTurnNCC = DebitTurnNCC
            _Turn.CreditTurnNCC = CreditTurnNCC
            DictForPreventDoubleCalcAccountTurn.Add(Key, _Turn)
        End If
        Return DictForPreventDoubleCalcAccountTurn(Key)
    End Function
#End Region

End Class
