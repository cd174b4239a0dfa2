' Supplies the functions that formulas evaluated by this engine can call: company parameters,
' partner and service lookups, memoized material turnover and cost sums, typed IIf overloads,
' period-boundary dates and accessors for pattern rows. f and Sum split a comma list of formula
' codes and add up the fMake result for each code. fMake fetches and normalizes the formula text,
' then compiles and evaluates it through SC. DateFirst and DateLast are engine state that fMake
' and Sum overwrite, so a period passed to one call carries over to later calls. The pattern
' constructor stores the row dictionaries and the current row number that DB, CR, SUMMA, SUMROE
' and related accessors read.
Imports System.Runtime.InteropServices
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Accountant.BusinessObjects.Common.CommonConst
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Documents
Imports QuataVik.Accountant.BusinessObjects.DocPatterns
Imports QuataVik.Core
Imports Ciloci.Flee

Partial Public Class FormulaEngine

#Region "Accounting Functions"

    ''' <summary>
    ''' Memoizes one turnover figure per argument combination in DictForPreventDoubleCalcMTRemTurn,
    ''' so repeated references in one formula run query BOS.CS() once. Material and partner are
    ''' passed on as their cached IDs, but Storage goes through as the code; its lookup only checks
    ''' that the code exists.
    ''' </summary>
    Private Function GetMTTurnSaleSumByStoragePartner(
        bGetQty As Boolean,
        SummaType As SummaTypes,
        MT As String,
        StartDate As Date,
        EndDate As Date,
        Storage As String,
        Partner As String) As Decimal
        ' Fields are joined with ColKeyDelimiter and the dates are converted to text, so keys stay
        ' distinct as long as codes do not contain the delimiter. The method-name prefix keeps
        ' these entries apart from the cost entries that share the dictionary.
        Dim colKey = "MTTurnSaleSumByStoragePartner" & ColKeyDelimiter & CInt(SummaType) & ColKeyDelimiter & MT & ColKeyDelimiter & StartDate & ColKeyDelimiter & EndDate & ColKeyDelimiter & Storage & ColKeyDelimiter & Partner
        If Not DictForPreventDoubleCalcMTRemTurn.ContainsKey(colKey) Then
            Dim mtCR = BOS.Cache.Materials().GetMaterialByCode(MT, True)
            If mtCR Is Nothing Then
                ' Returning Nothing from a Decimal function yields 0, and nothing is cached, so an
                ' unknown code is looked up again on every call.
                Return Nothing
            End If

            Dim storageCR = BOS.Cache.Storages().GetStorageByCode(Storage, True)
            If storageCR Is Nothing Then
                Return Nothing
            End If

            Dim partnerCR = BOS.Cache.Partners().GetPartnerByCode(Partner, True)
            If partnerCR Is Nothing Then
                Return Nothing
            End If

            Dim summa = BOS.CS().GetMTTurnSaleSumByStoragePartner(bGetQty, SummaType, mtCR.MTID, StartDate, EndDate, Storage, partnerCR.PartID)
            ' Only successful results are stored; a second call with the same key skips every
            ' cache lookup and the data query.
            DictForPreventDoubleCalcMTRemTurn.Add(colKey, summa)
        End If

        Return DictForPreventDoubleCalcMTRemTurn(colKey)
    End Function

    ''' <summary>
    ''' Follows the same memoization pattern as the turnover method but asks BOS.CS() for the cost
    ''' of sales, so an unknown material, storage or partner gives 0.
    ''' </summary>
    Private Function GetMTCostSaleSumByStoragePartner(
        SummaType As SummaTypes,
        MT As String,
        StartDate As Date,
        EndDate As Date,
        Storage As String,
        Partner As String) As Decimal
        Dim colKey = "MTCostSaleSumByStoragePartner" & ColKeyDelimiter & CInt(SummaType) & ColKeyDelimiter & MT & ColKeyDelimiter & StartDate & ColKeyDelimiter & EndDate & ColKeyDelimiter & Storage & ColKeyDelimiter & Partner
        If Not DictForPreventDoubleCalcMTRemTurn.ContainsKey(colKey) Then
            Dim mtCR = BOS.Cache.Materials().GetMaterialByCode(MT, True)
            If mtCR Is Nothing Then
                Return Nothing
            End If

            Dim storageCR = BOS.Cache.Storages().GetStorageByCode(Storage, True)
            If storageCR Is Nothing Then
                Return Nothing
            End If

            Dim partnerCR = BOS.Cache.Partners().GetPartnerByCode(Partner, True)
            If partnerCR Is Nothing Then
                Return Nothing
            End If

            Dim summa = BOS.CS().GetMTCostSaleSumByStoragePartner(SummaType, mtCR.MTID, StartDate, EndDate, Storage, partnerCR.PartID)
            DictForPreventDoubleCalcMTRemTurn.Add(colKey, summa)
        End If

        Return DictForPreventDoubleCalcMTRemTurn(colKey)
    End Function

    ''' <summary>
    ''' The optional first extra argument selects FullCaption over Caption; it goes through CBool,
    ''' so a value that cannot convert raises an exception. An unknown code gives an empty string.
    ''' </summary>
    Public Function GetServiceNameByCode(ByVal ServCode As String, ByVal ParamArray Arr() As Object) As String
        Dim bGetFullName As Boolean = False

        ' The IsNothing check lets a formula pass Null, which fMake substitutes for an empty
        ' argument, and still get the default short caption.
        If Not IsNothing(Arr) AndAlso UBound(Arr) >= 0 Then
            If Not IsNothing(Arr(0)) Then
                bGetFullName = CBool(Arr(0))
            End If
        End If

        Dim ServCR As ServicesCacheRow = BOS.Cache.Services().GetServiceByCode(ServCode, True)

        If ServCR IsNot Nothing Then
            If bGetFullName Then
                Return ServCR.FullCaption
            Else
                Return ServCR.Caption
            End If
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Any optional first extra argument is converted with CBool and selects whether the lookup
    ''' matches the full name instead of the short name; modDocs does the search.
    ''' </summary>
    Public Function GetServiceCodeByName(ByVal ServName As String, ByVal ParamArray Arr() As Object) As String
        Dim bSearchByFullName As Boolean = False

        If Not IsNothing(Arr) AndAlso UBound(Arr) >= 0 Then
            If Not IsNothing(Arr(0)) Then
                bSearchByFullName = CBool(Arr(0))
            End If
        End If

        Return modDocs.GetServiceCodeByNameOrFullName(BOS, ServName, bSearchByFullName)

    End Function

    ''' <summary>
    ''' An omitted Date parameter equals Date.MinValue, so a missing bound falls back to the
    ''' engine's current DateFirst or DateLast.
    ''' </summary>
    Public Function GetReceivedServSumByCode(ByVal servCode As String, Optional ByVal dateBegin As Date = Nothing, Optional ByVal dateEnd As Date = Nothing) As Decimal
        Return BOS.CS().GetReceivedServSumByCode(servCode, If(dateBegin = Date.MinValue, DateFirst, dateBegin), If(dateEnd = Date.MinValue, DateLast, dateEnd))
    End Function

    Public Function GetCompanyName() As String
        Return BOS.CoreParams().CompanyName
    End Function

    Public Function GetCompanyAddress() As String
        Return BOS.Params().CompanyAddress
    End Function

    Public Function GetCompanyBussAddress() As String
        Return BOS.Params().CompanyBusAddr
    End Function

    Public Function GetCompanyStateRegN() As String
        Return BOS.Params().StateRegister
    End Function

    ''' <summary>
    ''' StateRegDate can be unset; in that case an empty string is returned instead of a formatted
    ''' date.
    ''' </summary>
    Public Function GetCompanyStateRegDate() As String
        Dim dt = BOS.Params().StateRegDate
        If dt IsNot Nothing Then Return dt.FormatYYYYMMDD()
        Return ""
    End Function

    Public Function GetCompanyPhone() As String
        Return BOS.Params().Phone
    End Function

    Public Function GetCompanyTIN() As String
        Return BOS.Params().TaxCode
    End Function

    Public Function GetCompanyManagerName() As String
        Return BOS.Params().ManagerName
    End Function

    Public Function GetCompanyManagerPost() As String
        Return BOS.Params().ManagerPost
    End Function

    Public Function GetCompanyGenAccName() As String
        Return BOS.Params().ChiefAccountantName
    End Function

    Public Function GetCompanyGenAccPost() As String
        Return BOS.Params().ChiefAccountantPost
    End Function

    ''' <summary>
    ''' Works the same way as the service lookup: the optional flag selects FullCaption, and an
    ''' unknown partner code gives an empty string.
    ''' </summary>
    Public Function GetPartNameByCode(ByVal PartnerCode As String, ByVal ParamArray Arr() As Object) As String
        Dim bGetFullName As Boolean = False
        If Not IsNothing(Arr) AndAlso UBound(Arr) >= 0 Then
            If Not IsNothing(Arr(0)) Then
                bGetFullName = CBool(Arr(0))
            End If
        End If


        Dim PartCR As Directories.PartnersCacheRow = BOS.Cache.Partners().GetPartnerByCode(PartnerCode, True)
        If PartCR IsNot Nothing Then
            If bGetFullName Then
                Return PartCR.FullCaption
            Else
                Return PartCR.Caption
            End If
        End If

        Return ""
    End Function

    Public Function GetPartCodeByTaxCode(ByVal TaxCode As String) As String
        Return modDocs.GetPartnerCodeByTaxCode(BOS, TaxCode)
    End Function

    Public Function GetPartCodeBySettlAcc(ByVal SettlAcc As String) As String
        Return modDocs.GetPartnerCodeBySettlAcc(BOS, SettlAcc)
    End Function

#End Region

    ''' <summary>
    ''' Typed overloads let formulas pick a branch by argument type. Both branch expressions are
    ''' evaluated before the call, because they are ordinary arguments. The MarshalAs attribute sets
    ''' how the return value is marshaled for COM callers.
    ''' </summary>
    Public Overloads Function IIf(ByVal Condition As Boolean, ByVal ExpressionTrue As Decimal, ByVal ExpressionFalse As Decimal) As <MarshalAs(UnmanagedType.Currency)> Decimal
        If Condition Then
            Return ExpressionTrue
        Else
            Return ExpressionFalse
        End If
    End Function

    Public Overloads Function IIf(ByVal Condition As Boolean, ByVal ExpressionTrue As Double, ByVal ExpressionFalse As Double) As <MarshalAs(UnmanagedType.R8)> Double
        If Condition Then
            Return ExpressionTrue
        Else
            Return ExpressionFalse
        End If
    End Function

    Public Overloads Function IIf(ByVal Condition As Boolean, ByVal ExpressionTrue As String, ByVal ExpressionFalse As String) As String
        If Condition Then
            Return ExpressionTrue
        Else
            Return ExpressionFalse
        End If
    End Function

    Public Overloads Function IIf(ByVal Condition As Boolean, ByVal ExpressionTrue As Date, ByVal ExpressionFalse As Date) As Date
        If Condition Then
            Return ExpressionTrue
        Else
            Return ExpressionFalse
        End If
    End Function

    ''' <summary>
    ''' Array[0] Date DateBegin, Array[1] Date DateEnd
    ''' </summary>
    ''' <param name="FormulaCodes"></param>
    ''' <param name="Arr"></param>
    ''' <returns></returns>
    Public Function f(ByVal FormulaCodes As String, ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double
        ' The dates stay Nothing when they are not supplied, so fMake leaves the engine's current
        ' period unchanged instead of resetting it.
        Dim DateBegin As Object = Nothing
        Dim DateEnd As Object = Nothing
        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then
                DateBegin = CDate(Arr(0))
            End If
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then
                DateEnd = CDate(Arr(1))
            End If
        End If

        ' The total is accumulated as Decimal and converted to Double on return.
        Dim res = 0D
        ' For example, "A,B" gives fMake("A") + fMake("B"). An empty entry, such as the one left
        ' by a trailing comma, reaches fMake as an empty code and adds 0.
        Dim codes() As String = Split(FormulaCodes, ",")
        Try
            For index As Integer = 0 To UBound(codes)
                res += fMake(codes(index), DateBegin, DateEnd)
            Next
        Catch ex As Exception
            ' Only the message is kept; the original exception type and stack trace are not
            ' carried into the ASException.
            Throw New ASException(ex.Message)
        End Try

        Return res

    End Function

    ''' <summary>
    ''' Returns the calculation value for the given actual formula code
    ''' </summary>
    ''' <param name="FormulaCode">Обязательный параметр строки (20)</param>
    ''' <param name="FormulaText">Текст формулы</param>
    ''' <returns>Double</returns>
    ''' <remarks></remarks>
    Friend Function fMake(ByVal FormulaCode As String, Optional ByVal dDate1 As Object = Nothing, Optional ByVal dDate2 As Object = Nothing, Optional ByVal FormulaText As Object = Nothing) As Decimal
        ' The evaluation result is held as Double and converted to the Decimal return type at the
        ' end. A blank code skips every step and gives 0.
        Dim res As Double = 0

        If Not String.IsNullOrWhiteSpace(FormulaCode) Then

            ' These assignments overwrite the engine's period and are not undone, so every later
            ' formula on this instance sees the new dates.
            If Not IsNothing(dDate1) Then DateFirst = CDate(dDate1)
            If Not IsNothing(dDate2) Then DateLast = CDate(dDate2)

            Dim FormulaTxt As String
            ' A caller-supplied text is evaluated in place of the stored formula for FormulaCode;
            ' the code is then used only in the error message.
            If IsNothing(FormulaText) Then
                FormulaTxt = GetFormulaText(FormulaCode)
            Else
                FormulaTxt = FormulaText.ToString()
            End If

            ' Every space is removed, including any that appear inside quoted text in the formula.
            FormulaTxt = FormulaTxt.Replace(" ", "")
            ' Empty arguments become Null so that the parser sees a value in every position.
            ' Replace does not rescan its own output, so a single pass turns ",,," into ",Null,,".
            ' The second pass completes it to ",Null,Null,", and two passes cover a run of commas
            ' of any length.
            FormulaTxt = FormulaTxt.Replace(",,", ",Null,")
            FormulaTxt = FormulaTxt.Replace(",,", ",Null,")

            Try
                res = SC.CompileDynamic(FormulaTxt).Evaluate()
            Catch ex As Exception
                ' The formula code is prefixed to the parser's message so that the user can see
                ' which formula failed.
                Throw New ASException(QuataVik.Core.Resources.Code & " " & FormulaCode & vbNewLine & ex.Message)
            End Try

        End If

        Return res
    End Function


    ''' <summary>
    ''' Compiles and evaluates the given text directly, with none of fMake's space removal, Null
    ''' substitution or error wrapping.
    ''' </summary>
    Public Function EvalSum(ByVal FormulaTxt As String) As <MarshalAs(UnmanagedType.R8)> Double
        Return SC.CompileDynamic(FormulaTxt).Evaluate()
    End Function

    ''' <summary>
    ''' (method string CodsForSum) Возвращает сумму одноименных реквизитов документов в периоде
    ''' </summary>
    ''' <param name="CodsForSum">Form code list divided by (,). Если задано несколько кодов то сумма возвращается по всем кодам</param>
    ''' <param name="DateBeginEnd">Если включен учет периода (Date1,Date2). Дата z(DateBegin) и z(DateEnd)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Sum(ByVal CodsForSum As String, ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double

        ' Unlike f, Sum writes the supplied dates into DateFirst and DateLast before evaluating
        ' anything, and then passes those same fields to fMake for each code.
        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then
                DateFirst = CDate(Arr(0))
            End If
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then
                DateLast = CDate(Arr(1))
            End If
        End If

        ' Only the whole list is trimmed; each code is passed to fMake exactly as it appears
        ' between the commas.
        Dim strCods As String() = Split(CodsForSum.Trim(), ",")
        Dim res As Double = 0
        For Each strCod In strCods
            res += fMake(strCod, DateFirst, DateLast)
        Next

        Return res
    End Function

    Public Function AsRound(ByVal Number As Double, ByVal Precision As Integer) As <MarshalAs(UnmanagedType.R8)> Double
        ' The Decimal(Double) constructor throws OverflowException for NaN, infinity or values
        ' outside the Decimal range. Rounding is done by the RoundAs extension.
        Return New Decimal(Number).RoundAs(Precision)
    End Function

#Region "Часть утилитных методов"

    ''' <summary>
    ''' Returns the supplied value converted with CDate, or the engine's DateLast when nothing is
    ''' passed; GetStartDate does the same with DateFirst.
    ''' </summary>
    Private Function GetLastDate(ByVal dDate As Object) As Date
        If Not IsNothing(dDate) Then
            Return CDate(dDate)
        Else
            Return DateLast
        End If
    End Function

    Private Function GetStartDate(ByVal dDate As Object) As Date
        If Not IsNothing(dDate) Then
            Return CDate(dDate)
        Else
            Return DateFirst
        End If
    End Function

#End Region

#Region "WEEK_BEGIN|END MONTH_BEGIN|END QUARTE_BEGIN|END YEAR_BEGIN|END"

    ''' <summary>
    ''' Возвращает дату начала текущей недели (Начало периода заданной даты)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function WEEK_BEGIN() As Date
        ' Each period function takes no date argument and returns whatever SpecialDates computes,
        ' so the result does not depend on DateFirst or DateLast.
        Return SpecialDates.WEEK_BEGIN()
    End Function
    ''' <summary>
    ''' Возвращает дату окончания текущей недели (Конец периода заданной даты)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function WEEK_END() As Date
        Return SpecialDates.WEEK_END()
    End Function

    ''' <summary>
    ''' Возвращает дату начала текущего месяца (Начало периода заданной даты)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function MONTH_BEGIN() As Date
        Return SpecialDates.MONTH_BEGIN()
    End Function

    ''' <summary>
    ''' Возвращает дату окончания текущего месяца (Конец периода заданной даты)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function MONTH_END() As Date
        Return SpecialDates.MONTH_END()
    End Function

    ''' <summary>
    ''' Возвращает дату начала предыдущего месяца (Начало предыдущего периода заданной даты)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PREVIOUS_MONTH_BEGIN() As Date
        Return SpecialDates.PREVIOUS_MONTH_BEGIN()
    End Function

    ''' <summary>
    ''' Возвращает дату окончания предыдущего месяца (Конец предыдущего периода заданной даты)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PREVIOUS_MONTH_END() As Date
        Return SpecialDates.PREVIOUS_MONTH_END()
    End Function

    ''' <summary>
    ''' Возвращает дату начала текущего квартала (Начало периода заданной даты)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function QUARTE_BEGIN() As Date
        Return SpecialDates.QUARTE_BEGIN()
    End Function

    ''' <summary>
    ''' Возвращает дату окончания текущего квартала (Конец периода заданной даты)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function QUARTE_END() As Date
        Return SpecialDates.QUARTE_END()
    End Function

    ''' <summary>
    ''' Возвращает дату начала предыдущего квартала (Начало периода заданной даты)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PREVIOUS_QUARTE_BEGIN() As Date
        Return SpecialDates.PREVIOUS_QUARTE_BEGIN()
    End Function

    ''' <summary>
    ''' Возвращает дату окончания предыдущего квартала (Конец периода заданной даты)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PREVIOUS_QUARTE_END() As Date
        Return SpecialDates.PREVIOUS_QUARTE_END()
    End Function

    ''' <summary>
    ''' Возвращает дату начала текущего года (Начало периода заданной даты)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function YEAR_BEGIN() As Date
        Return SpecialDates.YEAR_BEGIN()
    End Function

    Public Function YEAR_END() As Date
        Return SpecialDates.YEAR_END()
    End Function

    Public Function PREVIOUS_YEAR_BEGIN() As Date
        Return SpecialDates.PREVIOUS_YEAR_BEGIN()
    End Function

    Public Function PREVIOUS_YEAR_END() As Date
        Return SpecialDates.PREVIOUS_YEAR_END()
    End Function
    ''' <summary>
    ''' Возвращает дату начала предыдущей недели (Начало предыдущего периода заданной даты)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PREVIOUS_WEEK_BEGIN() As Date
        Return SpecialDates.PREVIOUS_WEEK_BEGIN()
    End Function
    ''' <summary>
    ''' Возвращает дату окончания предыдущей недели (Конец предыдущего периода заданной даты)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PREVIOUS_WEEK_END() As Date
        Return SpecialDates.PREVIOUS_WEEK_END()
    End Function


#End Region

#Region " Pattern Calculation "

    ''' <summary>
    ''' Set to True only by the pattern constructor below, which marks an engine created to compute
    ''' pattern rows.
    ''' </summary>
    Private Property IsCallingFromPattern As Boolean = False
    ''' <summary>
    ''' Keys are a prefix from GetPrephix joined to a row number, for example "DBACC3" for the debit
    ''' account of row 3.
    ''' </summary>
    Private Property DictPatternValues As Dictionary(Of String, String)
    ''' <summary>
    ''' Holds the row sums keyed the same way, for example "SUMMACUR3" and "SUMMANCC3".
    ''' </summary>
    Private Property DictPatternSumValues As Dictionary(Of String, Decimal)
    Private Property mCurrentDate As Date
    Private Property mParamDocDate As Date

    ''' <summary>
    ''' BOS and the period must be assigned before Initialize and InitScriptControl run. The
    ''' dictionaries are stored by reference, so later changes the caller makes to them are visible
    ''' to the accessors.
    ''' </summary>
    Public Sub New(ByVal BOS As BusinessObjectsServer,
                   ByVal DateBegin As Date,
                   ByVal DateEnd As Date,
                   ByVal CurrentDate As Date,
                   ByVal ParamDocDate As Date,
                   ByVal dctValues As Dictionary(Of String, String),
                   ByVal dctSumm As Dictionary(Of String, Decimal),
                   ByVal CurrentCalcRowNum As Integer)
        Me.BOS = BOS
        IsCallingFromPattern = True
        mParamDocDate = ParamDocDate
        mCurrentDate = CurrentDate
        DateFirst = DateBegin
        DateLast = DateEnd
        Initialize()
        InitScriptControl()
        DictPatternValues = dctValues
        DictPatternSumValues = dctSumm
        CalcRowNum = CurrentCalcRowNum
    End Sub

    ''' <summary>
    ''' For example, DB(2) returns DictPatternValues("DBACC2"). A missing row raises an ASException
    ''' that names the function and row. ComVisible(False) hides the member from COM clients.
    ''' </summary>
    <ComVisible(False)>
    Public Function DB(ByVal rownum As Integer) As String
        If DictPatternValues.ContainsKey("DBACC" & rownum) Then
            Return DictPatternValues("DBACC" & rownum)
        Else
            Throw New ASException("DB(" & rownum & ") Invalid formula!")
        End If
    End Function

    <ComVisible(False)>
    Public Function CR(ByVal rownum As Integer) As String
        If DictPatternValues.ContainsKey("CRACC" & rownum) Then
            Return DictPatternValues("CRACC" & rownum)
        Else
            Throw New ASException("CR(" & rownum & ") Invalid formula!")
        End If
    End Function

    ''' <summary>
    ''' Works like DB and CR, reading the "CURDB" entry for the given row; a missing row raises an
    ''' ASException.
    ''' </summary>
    <ComVisible(False)>
    Public Function CURDB(ByVal rownum As Integer) As String
        If DictPatternValues.ContainsKey("CURDB" & rownum) Then
            Return DictPatternValues("CURDB" & rownum)
        Else
            Throw New ASException("CURDB(" & rownum & ") Invalid formula!")
        End If
    End Function
    <ComVisible(False)>
    Public Function CURCR(ByVal rownum As Integer) As String
        If DictPatternValues.ContainsKey("CURCR" & rownum) Then
            Return DictPatternValues("CURCR" & rownum)
        Else
            Throw New ASException("CURCR(" & rownum & ") Invalid formula!")
        End If
    End Function
    ''' <summary>
    ''' Works like DB and CR, reading the "PRDB" entry for the given row; a missing row raises an
    ''' ASException.
    ''' </summary>
    <ComVisible(False)>
    Public Function PRDB(ByVal rownum As Integer) As String
        If DictPatternValues.ContainsKey("PRDB" & rownum) Then
            Return DictPatternValues("PRDB" & rownum)
        Else
            Throw New ASException("PRDB(" & rownum & ") Invalid formula!")
        End If
    End Function

    <ComVisible(False)>
    Public Function PRCR(ByVal rownum As Integer) As String
        If DictPatternValues.ContainsKey("PRCR" & rownum) Then
            Return DictPatternValues("PRCR" & rownum)
        Else
            Throw New ASException("PRCR(" & rownum & ") Invalid formula!")
        End If
    End Function

    ''' <summary>
    ''' Reads "SUMMACUR" plus the row number, then converts the stored Decimal to Double for the
    ''' formula.
    ''' </summary>
    Public Function SUMMA(ByVal rownum As Integer) As <MarshalAs(UnmanagedType.R8)> Double
        If DictPatternSumValues.ContainsKey(GetPrephix(PatternCalcMode.SummaCurr) & rownum) Then
            Return DictPatternSumValues(GetPrephix(PatternCalcMode.SummaCurr) & rownum)
        Else
            Throw New ASException("SUMMA(" & rownum & ") Invalid formula!")
        End If
    End Function
    ''' <summary>
    ''' Reads "SUMMANCC" plus the row number; a missing row raises an ASException in the same way as
    ''' SUMMA.
    ''' </summary>
    Public Function SUMMANC(ByVal rownum As Integer) As <MarshalAs(UnmanagedType.R8)> Double
        If DictPatternSumValues.ContainsKey(GetPrephix(PatternCalcMode.SummaNCC) & rownum) Then
            Return DictPatternSumValues(GetPrephix(PatternCalcMode.SummaNCC) & rownum)
        Else
            Throw New ASException("SUMMANC(" & rownum & ") Invalid formula!")
        End If
    End Function

    ''' <summary>
    ''' These prefixes must match the literal prefixes used by DB, CR, CURDB, CURCR, PRDB and PRCR,
    ''' because both sets of methods index the same dictionary. Any other mode gives "COMM".
    ''' </summary>
    Private Function GetPrephix(pCalcMode As PatternCalcMode) As String
        Select Case pCalcMode
            Case PatternCalcMode.AccDB
                GetPrephix = "DBACC"
            Case PatternCalcMode.AccCR
                GetPrephix = "CRACC"
            Case PatternCalcMode.CurrCR
                GetPrephix = "CURCR"
            Case PatternCalcMode.CurrDB
                GetPrephix = "CURDB"
            Case PatternCalcMode.PartDB
                GetPrephix = "PRDB"
            Case PatternCalcMode.PartCR
                GetPrephix = "PRCR"
            Case PatternCalcMode.SummaCurr
                GetPrephix = "SUMMACUR"
            Case PatternCalcMode.SummaNCC
                GetPrephix = "SUMMANCC"
            Case Else
                GetPrephix = "COMM"
        End Select
    End Function

    ''' <summary>
    ''' Returns 0 when the referenced row has no currency sum. For each row, the currency is the
    ''' nonblank CURDB value unless it equals BOS.NCC(), in which case CURCR is used; a blank value
    ''' becomes BOS.NCC(). For example, with SUMMACUR2 = 100, CURDB2 blank, CURCR2 "USD" and CURDB5
    ''' "EUR", SUMROE(2) on row 5 calls GetROE("USD", "EUR", 100).
    ''' </summary>
    Public Function SUMROE(ByVal rownum As Integer) As <MarshalAs(UnmanagedType.R8)> Double
        Dim DBCurr As String = BOS.NCC()
        Dim CRCurr As String = BOS.NCC()
        Dim SummaCurr As Decimal = 0
        If DictPatternSumValues.ContainsKey(GetPrephix(PatternCalcMode.SummaCurr) & rownum) Then
            SummaCurr = DictPatternSumValues(GetPrephix(PatternCalcMode.SummaCurr) & rownum)
        Else
            Return 0
        End If

        If DictPatternValues.ContainsKey(GetPrephix(PatternCalcMode.CurrDB) & rownum) Then
            DBCurr = DictPatternValues(GetPrephix(PatternCalcMode.CurrDB) & rownum)
            If String.IsNullOrWhiteSpace(DBCurr) Then DBCurr = BOS.NCC()
            If DBCurr = BOS.NCC() AndAlso DictPatternValues.ContainsKey(GetPrephix(PatternCalcMode.CurrCR) & rownum) Then
                DBCurr = DictPatternValues(GetPrephix(PatternCalcMode.CurrCR) & rownum)
                If String.IsNullOrWhiteSpace(DBCurr) Then DBCurr = BOS.NCC()
            End If
        ElseIf DictPatternValues.ContainsKey(GetPrephix(PatternCalcMode.CurrCR) & rownum) Then
            DBCurr = DictPatternValues(GetPrephix(PatternCalcMode.CurrCR) & rownum)
            If String.IsNullOrWhiteSpace(DBCurr) Then DBCurr = BOS.NCC()
        End If

        ' The second currency comes from the row currently being computed (CalcRowNum), not from
        ' the rownum argument.
        If DictPatternValues.ContainsKey(GetPrephix(PatternCalcMode.CurrDB) & CalcRowNum) Then
            CRCurr = DictPatternValues(GetPrephix(PatternCalcMode.CurrDB) & CalcRowNum)
            If String.IsNullOrWhiteSpace(CRCurr) Then CRCurr = BOS.NCC()
            If CRCurr = BOS.NCC() AndAlso DictPatternValues.ContainsKey(GetPrephix(PatternCalcMode.CurrCR) & CalcRowNum) Then
                CRCurr = DictPatternValues(GetPrephix(PatternCalcMode.CurrCR) & CalcRowNum)
                If String.IsNullOrWhiteSpace(CRCurr) Then CRCurr = BOS.NCC()
            End If
        ElseIf DictPatternValues.ContainsKey(GetPrephix(PatternCalcMode.CurrCR) & CalcRowNum) Then
            CRCurr = DictPatternValues(GetPrephix(PatternCalcMode.CurrCR) & CalcRowNum)
            If String.IsNullOrWhiteSpace(CRCurr) Then CRCurr = BOS.NCC()
        End If

        Return GetROE(DBCurr, CRCurr, SummaCurr)
    End Function

    ''' <summary>
    ''' Row number of the pattern row now being computed, set by the pattern constructor; SUMROE
    ''' reads it to choose the target currency.
    ''' </summary>
    <ComVisible(False)>
    Public Property CalcRowNum As Integer

#End Region

End Class
