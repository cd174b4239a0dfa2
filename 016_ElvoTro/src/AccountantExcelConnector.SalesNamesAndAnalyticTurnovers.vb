' Answers the connector's sales-sum and sales-quantity queries, material and service name/code
' lookups, and turnover queries by analytics, by forwarding each one to MyCalcEngine. Every public
' method follows the same path: it returns 0 (or "" for lookups) when CalcMode is nonzero or
' IsConnected() is false, it fills an omitted start or end date from the shared
' gDateBegin/gDateEnd, and it calls InitFormulaEngine() before touching MyCalcEngine. Sum and
' quantity variants share one engine method and differ only in a leading Boolean flag. No result
' is computed here; all arithmetic and filtering happen inside MyCalcEngine.
Option Explicit On

Imports System.Runtime.InteropServices
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Common

Partial Public Class AccountantExcelConnector
    Implements IAccountantExcelConnector

#Region "  КОЛИЧЕСТВЕННО-СУММОВЫЕ ФУНКЦИИ  "

    '====================================================================================
    Public Function MTCostSaleSumByPartner(ByVal Materials As String,
                         ByVal Partners As String,
                         Optional ByVal StartDate As Object = Nothing,
                         Optional ByVal EndDate As Object = Nothing,
                         Optional ByVal Storages As String = "",
                         Optional ByVal SummaType As CommonConst.SummaTypes = CommonConst.SummaTypes.NCCSumm) As Decimal Implements IAccountantExcelConnector.MTCostSaleSumByPartner

        ' Gate first: a nonzero CalcMode or a missing connection ends the call with 0 before any
        ' date is resolved or the engine is touched. OrElse short-circuits, so IsConnected() is
        ' not even called while CalcMode is nonzero. A caller cannot tell this 0 apart from a
        ' genuine zero total.
        If CalcMode <> 0 OrElse Not IsConnected() Then Return 0

        ' Kept as Object so that either the caller's value or the gDate fallback can be held
        ' without conversion; whatever object the caller supplied is forwarded unchanged.
        Dim MyDateBegin, MyDateEnd As Object

        ' Only an omitted or Nothing StartDate falls back to gDateBegin; any supplied value is
        ' kept as is. Example: StartDate omitted and EndDate given gives a period from gDateBegin
        ' to the given EndDate.
        MyDateBegin = If(IsNothing(StartDate), gDateBegin, StartDate)
        MyDateEnd = If(IsNothing(EndDate), gDateEnd, EndDate)
        ' InitFormulaEngine() must return True before MyCalcEngine is used; when it returns False,
        ' control falls through to the final Return 0.
        If InitFormulaEngine() Then
            ' Unlike the other sales wrappers, no leading flag is passed here. Partners is
            ' required and goes second, and SummaType is forwarded as given, defaulting to
            ' NCCSumm.
            Return MyCalcEngine.MTCostSaleSumByPartner(Materials, Partners, MyDateBegin, MyDateEnd, Storages, SummaType)
        End If
        Return 0
    End Function
    '====================================================================================
    Public Function MTGroupSaleSum(ByVal MTGroups As String,
                         Optional ByVal StartDate As Object = Nothing,
                         Optional ByVal EndDate As Object = Nothing,
                         Optional ByVal Storages As String = "",
                         Optional ByVal Partners As String = "",
                         Optional ByVal SummaType As CommonConst.SummaTypes = CommonConst.SummaTypes.NCCSumm) As Decimal Implements IAccountantExcelConnector.MTGroupSaleSum

        ' Same gate and date defaulting as MTCostSaleSumByPartner. This group-level sum and its
        ' quantity twin MTGroupSaleQty share a single engine method.
        If CalcMode <> 0 OrElse Not IsConnected() Then Return 0

        Dim MyDateBegin, MyDateEnd As Object

        MyDateBegin = If(IsNothing(StartDate), gDateBegin, StartDate)
        MyDateEnd = If(IsNothing(EndDate), gDateEnd, EndDate)
        If InitFormulaEngine() Then
            ' False selects the sum variant of MTGroupSaleSum, and MTGroupSaleQty calls the same
            ' method with True. An empty Storages or Partners string is forwarded unchanged, so
            ' what an empty filter means is decided by the engine.
            Return MyCalcEngine.MTGroupSaleSum(False, MTGroups, MyDateBegin, MyDateEnd, Storages, Partners, SummaType)
        End If
        Return 0

    End Function
    '=====================================================================================
    Public Function MTSaleQty(ByVal Materials As String,
                         Optional ByVal StartDate As Object = Nothing,
                         Optional ByVal EndDate As Object = Nothing,
                         Optional ByVal Storages As String = "",
                         Optional ByVal Partners As String = "") As Decimal Implements IAccountantExcelConnector.MTSaleQty

        ' Quantity query for materials; it returns 0 on the same three gates as the sum functions.
        If CalcMode <> 0 OrElse Not IsConnected() Then Return 0

        Dim MyDateBegin, MyDateEnd As Object

        MyDateBegin = If(IsNothing(StartDate), gDateBegin, StartDate)
        MyDateEnd = If(IsNothing(EndDate), gDateEnd, EndDate)
        If InitFormulaEngine() Then
            ' The quantity comes from the engine's MTSaleSum with the flag set to True. No
            ' SummaType is passed because this wrapper exposes none.
            Return MyCalcEngine.MTSaleSum(True, Materials, MyDateBegin, MyDateEnd, Storages, Partners)
        End If
        Return 0
    End Function
    '======================================================================================
    Public Function MTGroupSaleQty(ByVal MTGroups As String,
                         Optional ByVal StartDate As Object = Nothing,
                         Optional ByVal EndDate As Object = Nothing,
                         Optional ByVal Storages As String = "",
                         Optional ByVal Partners As String = "") As Decimal Implements IAccountantExcelConnector.MTGroupSaleQty

        ' Group quantity; same guard, so a disconnected or non-zero CalcMode state yields 0.
        If CalcMode <> 0 OrElse Not IsConnected() Then Return 0

        Dim MyDateBegin, MyDateEnd As Object

        MyDateBegin = If(IsNothing(StartDate), gDateBegin, StartDate)
        MyDateEnd = If(IsNothing(EndDate), gDateEnd, EndDate)
        If InitFormulaEngine() Then
            ' Passing True to the method that MTGroupSaleSum calls with False turns the group sum
            ' into a group quantity; changing the flag's meaning in the engine affects both
            ' wrappers at once.
            Return MyCalcEngine.MTGroupSaleSum(True, MTGroups, MyDateBegin, MyDateEnd, Storages, Partners)
        End If
        Return 0

    End Function
    '=====================================================================================
    Public Function MTSaleSumByPRGroup(ByVal Materials As String,
                                   Optional ByVal StartDate As Object = Nothing,
                                   Optional ByVal EndDate As Object = Nothing,
                                   Optional ByVal Storages As String = "",
                                   Optional ByVal PartnerGroups As String = "",
                                   Optional ByVal SummaType As CommonConst.SummaTypes = CommonConst.SummaTypes.NCCSumm) As Decimal Implements IAccountantExcelConnector.MTSaleSumByPRGroup

        ' Same flow as MTSaleQty's sum counterpart, but the filter is PartnerGroups rather than
        ' individual Partners.
        If CalcMode <> 0 OrElse Not IsConnected() Then Return 0

        Dim MyDateBegin, MyDateEnd As Object

        MyDateBegin = If(IsNothing(StartDate), gDateBegin, StartDate)
        MyDateEnd = If(IsNothing(EndDate), gDateEnd, EndDate)
        If InitFormulaEngine() Then
            ' False picks the sum variant; MTSaleQtyByPRGroup calls the same engine method with
            ' True and without SummaType.
            Return MyCalcEngine.MTSaleSumByPRGroup(False, Materials, MyDateBegin, MyDateEnd, Storages, PartnerGroups, SummaType)
        End If
        Return 0
    End Function
    '====================================================================================
    Public Function MTGroupSaleSumByPRGroup(ByVal MTGroups As String,
                         Optional ByVal StartDate As Object = Nothing,
                         Optional ByVal EndDate As Object = Nothing,
                         Optional ByVal Storages As String = "",
                         Optional ByVal PartnerGroups As String = "",
                         Optional ByVal SummaType As CommonConst.SummaTypes = CommonConst.SummaTypes.NCCSumm) As Decimal Implements IAccountantExcelConnector.MTGroupSaleSumByPRGroup

        ' Group-of-materials by group-of-partners sum; it returns 0 when CalcMode is nonzero or
        ' there is no connection.
        If CalcMode <> 0 OrElse Not IsConnected() Then Return 0

        Dim MyDateBegin, MyDateEnd As Object

        MyDateBegin = If(IsNothing(StartDate), gDateBegin, StartDate)
        MyDateEnd = If(IsNothing(EndDate), gDateEnd, EndDate)
        If InitFormulaEngine() Then
            ' Flag False means sum; MTGroupSaleQtyByPRGroup reuses this engine method with True.
            Return MyCalcEngine.MTGroupSaleSumByPRGroup(False, MTGroups, MyDateBegin, MyDateEnd, Storages, PartnerGroups, SummaType)
        End If

        Return 0
    End Function
    '=====================================================================================
    Public Function MTSaleQtyByPRGroup(ByVal Materials As String,
                         Optional ByVal StartDate As Object = Nothing,
                         Optional ByVal EndDate As Object = Nothing,
                         Optional ByVal Storages As String = "",
                         Optional ByVal PartnerGroups As String = "") As Decimal Implements IAccountantExcelConnector.MTSaleQtyByPRGroup

        ' Quantity counterpart of MTSaleSumByPRGroup, sharing its gates and date fallback.
        If CalcMode <> 0 OrElse Not IsConnected() Then Return 0

        Dim MyDateBegin, MyDateEnd As Object

        MyDateBegin = If(IsNothing(StartDate), gDateBegin, StartDate)
        MyDateEnd = If(IsNothing(EndDate), gDateEnd, EndDate)
        If InitFormulaEngine() Then
            ' True switches MTSaleSumByPRGroup to quantities; SummaType is not passed, matching
            ' the other quantity wrappers.
            Return MyCalcEngine.MTSaleSumByPRGroup(True, Materials, MyDateBegin, MyDateEnd, Storages, PartnerGroups)
        End If

        Return 0
    End Function
    '======================================================================================
    Public Function MTGroupSaleQtyByPRGroup(ByVal MTGroups As String,
                         Optional ByVal StartDate As Object = Nothing,
                         Optional ByVal EndDate As Object = Nothing,
                         Optional ByVal Storages As String = "",
                         Optional ByVal PartnerGroups As String = "") As Decimal Implements IAccountantExcelConnector.MTGroupSaleQtyByPRGroup

        ' Quantity counterpart of MTGroupSaleSumByPRGroup; a failed gate gives 0.
        If CalcMode <> 0 OrElse Not IsConnected() Then Return 0

        Dim MyDateBegin, MyDateEnd As Object

        MyDateBegin = If(IsNothing(StartDate), gDateBegin, StartDate)
        MyDateEnd = If(IsNothing(EndDate), gDateEnd, EndDate)
        If InitFormulaEngine() Then
            ' Same engine method as MTGroupSaleSumByPRGroup, with the flag set to True for
            ' quantity.
            Return MyCalcEngine.MTGroupSaleSumByPRGroup(True, MTGroups, MyDateBegin, MyDateEnd, Storages, PartnerGroups)
        End If

        Return 0
    End Function
#End Region

#Region "  НАИМЕНОВАНИЯ  "

    '=====================================================================================
    Public Function GetMTNameByCode(ByVal MTCode As String,
                                   Optional ByVal IsFullName As Boolean = False) As String Implements IAccountantExcelConnector.GetMTNameByCode

        ' All three gates are folded into one condition, and the result is "" rather than 0.
        ' InitFormulaEngine() is called only when CalcMode is zero and the connection is up, so an
        ' empty result can come from any failed gate as well as from the lookup itself.
        If CalcMode <> 0 OrElse Not IsConnected() OrElse Not InitFormulaEngine() Then Return ""
        ' IsFullName is forwarded unchanged and defaults to False when omitted.
        Return MyCalcEngine.GetMTNameByCode(MTCode, IsFullName)
    End Function
    '=====================================================================================
    Public Function GetMTCodeByName(ByVal MTName As String,
                                   Optional ByVal IsFullName As Boolean = False) As String Implements IAccountantExcelConnector.GetMTCodeByName

        ' Reverse lookup, name to code; it uses the same combined gate and returns "" on failure.
        If CalcMode <> 0 OrElse Not IsConnected() OrElse Not InitFormulaEngine() Then Return ""
        Return MyCalcEngine.GetMTCodeByName(MTName, IsFullName)
    End Function
    '=========================================================================================
    Public Function GetServiceNameByCode(ByVal ServCode As String,
                                   Optional ByVal IsFullName As Boolean = False) As String Implements IAccountantExcelConnector.GetServiceNameByCode

        ' Service name by code; it uses the same combined gate as the material lookups.
        If CalcMode <> 0 OrElse Not IsConnected() OrElse Not InitFormulaEngine() Then Return ""
        Return MyCalcEngine.GetServiceNameByCode(ServCode, IsFullName)
    End Function
    '=====================================================================================
    Public Function GetServiceCodeByName(ByVal ServName As String,
                                   Optional ByVal IsFullName As Boolean = False) As String Implements IAccountantExcelConnector.GetServiceCodeByName

        ' Service code by name; it mirrors GetMTCodeByName, including the IsFullName default.
        If CalcMode <> 0 OrElse Not IsConnected() OrElse Not InitFormulaEngine() Then Return ""
        Return MyCalcEngine.GetServiceCodeByName(ServName, IsFullName)
    End Function
    '#01-11 [ВЫПОЛНЕНИЕ УСЛУГ]
    '=====================================================================================
    Public Function GetReceivedServSumByCode(ByVal servCode As String,
                      Optional ByVal dateStart As System.DateTime = Nothing,
                      Optional ByVal dateEnd As System.DateTime = Nothing) As Decimal Implements IAccountantExcelConnector.GetReceivedServSumByCode
        ' These dates are DateTime rather than Object, and the Nothing default in VB is the
        ' default DateTime value. They are passed straight through, with no fallback to
        ' gDateBegin/gDateEnd, unlike every other method here.
        If CalcMode <> 0 OrElse Not IsConnected() OrElse Not InitFormulaEngine() Then Return 0
        ' The service code and both dates go to the engine exactly as received.
        Return MyCalcEngine.GetReceivedServSumByCode(servCode, dateStart, dateEnd)
    End Function
#End Region

#Region "  ОБОРОТЫ ПО АНАЛИТИКАМ  "

    '=====================================================================================
    Public Function TurnCrAn(ByVal Partners As String,
                         Optional ByVal StartDate As Object = Nothing,
                         Optional ByVal EndDate As Object = Nothing,
                         Optional ByVal SyntAccount As String = "",
                         Optional ByVal CurrCode As String = "") As Decimal Implements IAccountantExcelConnector.TurnCrAn

        ' Turnover by partner analytics returns 0 on a nonzero CalcMode or when there is no
        ' connection, before any argument is prepared.
        If CalcMode <> 0 OrElse Not IsConnected() Then Return 0

        ' The My* locals are plain copies of the string parameters. Only the two dates receive a
        ' fallback value.
        Dim MyPartners As String = Partners
        Dim MySyntAccount As String = SyntAccount
        ' Example: a call with only Partners and EndDate gives MyDateBegin = gDateBegin and keeps
        ' the caller's EndDate.
        Dim MyDateBegin As Object = If(IsNothing(StartDate), gDateBegin, StartDate)
        Dim MyDateEnd As Object = If(IsNothing(EndDate), gDateEnd, EndDate)
        Dim MyCurrCode As String = CurrCode

        If InitFormulaEngine() Then
            ' The argument order differs from the public signature: SyntAccount goes before the
            ' dates and CurrCode goes last. Any change to either side must keep this mapping.
            Return MyCalcEngine.TurnCrAn(MyPartners, MySyntAccount, MyDateBegin, MyDateEnd, MyCurrCode)
        Else
            Return 0
        End If

    End Function
    '=====================================================================================
    Public Function TurnDbAn(ByVal Partners As String,
                         Optional ByVal StartDate As Object = Nothing,
                         Optional ByVal EndDate As Object = Nothing,
                         Optional ByVal SyntAccount As String = "",
                         Optional ByVal CurrCode As String = "") As Decimal Implements IAccountantExcelConnector.TurnDbAn

        ' Same preparation as TurnCrAn; only the engine method differs.
        If CalcMode <> 0 OrElse Not IsConnected() Then Return 0

        Dim MyPartners As String = Partners
        Dim MySyntAccount As String = SyntAccount
        Dim MyDateBegin As Object = If(IsNothing(StartDate), gDateBegin, StartDate)
        Dim MyDateEnd As Object = If(IsNothing(EndDate), gDateEnd, EndDate)
        Dim MyCurrCode As String = CurrCode

        If InitFormulaEngine() Then
            ' The argument order matches TurnCrAn's call: partners, account, begin, end, currency.
            Return MyCalcEngine.TurnDbAn(MyPartners, MySyntAccount, MyDateBegin, MyDateEnd, MyCurrCode)
        Else
            Return 0
        End If

    End Function
    '=====================================================================================
    Public Function CurTurnCrAn(ByVal CurrCode As String,
                            ByVal Partners As String,
                            Optional ByVal StartDate As Object = Nothing,
                            Optional ByVal EndDate As Object = Nothing,
                            Optional ByVal SyntAccount As String = "") As Decimal Implements IAccountantExcelConnector.CurTurnCrAn

        ' CurrCode is required here and comes first in the signature, unlike TurnCrAn where it is
        ' optional and last.
        If CalcMode <> 0 OrElse Not IsConnected() Then Return 0

        Dim MyPartners As String = Partners
        Dim MySyntAccount As String = SyntAccount
        Dim MyDateBegin As Object = If(IsNothing(StartDate), gDateBegin, StartDate)
        Dim MyDateEnd As Object = If(IsNothing(EndDate), gDateEnd, EndDate)
        Dim MyCurrCode As String = CurrCode

        If InitFormulaEngine() Then
            ' The engine receives currency, partners, SyntAccount and then the dates. This is a
            ' different order from the signature, which has the dates before SyntAccount.
            Return MyCalcEngine.CurTurnCrAn(MyCurrCode, MyPartners, MySyntAccount, MyDateBegin, MyDateEnd)
        Else
            Return 0
        End If

    End Function
    '=====================================================================================
    Public Function CurTurnDbAn(ByVal CurrCode As String,
                            ByVal Partners As String,
                            Optional ByVal StartDate As Object = Nothing,
                            Optional ByVal EndDate As Object = Nothing,
                            Optional ByVal SyntAccount As String = "") As Decimal Implements IAccountantExcelConnector.CurTurnDbAn

        ' Mirror of CurTurnCrAn, with identical gates and date fallback.
        If CalcMode <> 0 OrElse Not IsConnected() Then Return 0

        Dim MyPartners As String = Partners
        Dim MySyntAccount As String = SyntAccount
        Dim MyDateBegin As Object = If(IsNothing(StartDate), gDateBegin, StartDate)
        Dim MyDateEnd As Object = If(IsNothing(EndDate), gDateEnd, EndDate)
        Dim MyCurrCode As String = CurrCode

        If InitFormulaEngine() Then
            ' Same argument order as CurTurnCrAn's engine call.
            Return MyCalcEngine.CurTurnDbAn(MyCurrCode, MyPartners, MySyntAccount, MyDateBegin, MyDateEnd)
        Else
            Return 0
        End If

    End Function
    '=====================================================================================
    Public Function CurTurnCrByAnGroup(ByVal CurrCode As String,
                            ByVal PartnerGroups As String,
                            Optional ByVal StartDate As Object = Nothing,
                            Optional ByVal EndDate As Object = Nothing,
                            Optional ByVal SyntAccount As String = "") As Decimal Implements IAccountantExcelConnector.CurTurnCrByAnGroup

        ' Group variant of CurTurnCrAn: PartnerGroups replaces Partners as the required filter.
        If CalcMode <> 0 OrElse Not IsConnected() Then Return 0

        Dim MyPartnerGroups As String = PartnerGroups
        Dim MySyntAccount As String = SyntAccount
        Dim MyDateBegin As Object = If(IsNothing(StartDate), gDateBegin, StartDate)
        Dim MyDateEnd As Object = If(IsNothing(EndDate), gDateEnd, EndDate)
        Dim MyCurrCode As String = CurrCode

        If InitFormulaEngine() Then
            ' In the group calls the dates come before SyntAccount, while CurTurnCrAn passes
            ' SyntAccount before the dates. Check each engine signature individually when editing.
            Return MyCalcEngine.CurTurnCrByAnGroup(MyCurrCode, MyPartnerGroups, MyDateBegin, MyDateEnd, MySyntAccount)
        Else
            Return 0
        End If

    End Function
    '=====================================================================================
    Public Function CurTurnDbByAnGroup(ByVal CurrCode As String,
                            ByVal PartnerGroups As String,
                            Optional ByVal StartDate As Object = Nothing,
                            Optional ByVal EndDate As Object = Nothing,
                            Optional ByVal SyntAccount As String = "") As Decimal Implements IAccountantExcelConnector.CurTurnDbByAnGroup

        ' Mirror of CurTurnCrByAnGroup; a failed gate gives 0.
        If CalcMode <> 0 OrElse Not IsConnected() Then Return 0

        Dim MyPartnerGroups As String = PartnerGroups
        Dim MySyntAccount As String = SyntAccount
        Dim MyDateBegin As Object = If(IsNothing(StartDate), gDateBegin, StartDate)
        Dim MyDateEnd As Object = If(IsNothing(EndDate), gDateEnd, EndDate)
        Dim MyCurrCode As String = CurrCode

        If InitFormulaEngine() Then
            ' Same argument order as CurTurnCrByAnGroup: currency, groups, dates, account.
            Return MyCalcEngine.CurTurnDbByAnGroup(MyCurrCode, MyPartnerGroups, MyDateBegin, MyDateEnd, MySyntAccount)
        Else
            Return 0
        End If

    End Function
    '=====================================================================================
    Public Function TurnCrByAnGroup(ByVal PartnerGroups As String,
                            Optional ByVal StartDate As Object = Nothing,
                            Optional ByVal EndDate As Object = Nothing,
                            Optional ByVal SyntAccount As String = "",
                            Optional ByVal CurrCode As String = "",
                            Optional ByVal SyntAccountDb As String = "",
                            Optional ByVal CurrCodeDb As String = "") As Decimal Implements IAccountantExcelConnector.TurnCrByAnGroup

        ' Besides the main SyntAccount/CurrCode pair, this variant accepts a second pair,
        ' SyntAccountDb/CurrCodeDb. All four are optional and default to "".
        If CalcMode <> 0 OrElse Not IsConnected() Then Return 0

        Dim MyPartnerGroups As String = PartnerGroups
        Dim MySyntAccount As String = SyntAccount
        Dim MyDateBegin As Object = If(IsNothing(StartDate), gDateBegin, StartDate)
        Dim MyDateEnd As Object = If(IsNothing(EndDate), gDateEnd, EndDate)
        Dim MyCurrCode As String = CurrCode
        Dim MyCurrCodeDb As String = CurrCodeDb
        Dim MySyntAccountDb As String = SyntAccountDb

        If InitFormulaEngine() Then
            ' Order passed: groups, dates, main account, main currency, then the Db account and Db
            ' currency. It matches the signature, apart from StartDate/EndDate being resolved.
            Return MyCalcEngine.TurnCrByAnGroup(MyPartnerGroups, MyDateBegin, MyDateEnd, MySyntAccount, MyCurrCode, MySyntAccountDb, MyCurrCodeDb)
        Else
            Return 0
        End If

    End Function
    '=====================================================================================
    Public Function TurnDbByAnGroup(ByVal PartnerGroups As String,
                            Optional ByVal StartDate As Object = Nothing,
                            Optional ByVal EndDate As Object = Nothing,
                            Optional ByVal SyntAccount As String = "",
                            Optional ByVal CurrCode As String = "",
                            Optional ByVal SyntAccountCr As String = "",
                            Optional ByVal CurrCodeCr As String = "") As Decimal Implements IAccountantExcelConnector.TurnDbByAnGroup

        ' Mirror of TurnCrByAnGroup, where the extra pair is SyntAccountCr/CurrCodeCr.
        If CalcMode <> 0 OrElse Not IsConnected() Then Return 0

        Dim MyPartnerGroups As String = PartnerGroups
        Dim MySyntAccount As String = SyntAccount
        Dim MyDateBegin As Object = If(IsNothing(StartDate), gDateBegin, StartDate)
        Dim MyDateEnd As Object = If(IsNothing(EndDate), gDateEnd, EndDate)
        Dim MyCurrCode As String = CurrCode
        Dim MyCurrCodeCr As String = CurrCodeCr
        Dim MySyntAccountCr As String = SyntAccountCr

        If InitFormulaEngine() Then
            ' Same positions as TurnCrByAnGroup's call, with the Cr pair in the last two slots.
            Return MyCalcEngine.TurnDbByAnGroup(MyPartnerGroups, MyDateBegin, MyDateEnd, MySyntAccount, MyCurrCode, MySyntAccountCr, MyCurrCodeCr)
        Else
            Return 0
        End If

    End Function
    '=====================================================================================
    Public Function TurnDbCrAn(ByVal PartnerDb As String,
                           ByVal PartnerCr As String,
                           Optional ByVal StartDate As Object = Nothing,
                           Optional ByVal EndDate As Object = Nothing,
                           Optional ByVal SyntAccountDb As String = "",
                           Optional ByVal SyntAccountCr As String = "",
                           Optional ByVal CurrCodeDb As String = "",
                           Optional ByVal CurrCodeCr As String = "") As Decimal Implements IAccountantExcelConnector.TurnDbCrAn

        ' Takes one partner filter for each side, PartnerDb and PartnerCr, plus an optional
        ' account and currency for each side.
        If CalcMode <> 0 OrElse Not IsConnected() Then Return 0

        Dim MySyntAccountDb As String = SyntAccountDb
        Dim MySyntAccountCr As String = SyntAccountCr
        Dim MyDateBegin As Object = If(IsNothing(StartDate), gDateBegin, StartDate)
        Dim MyDateEnd As Object = If(IsNothing(EndDate), gDateEnd, EndDate)
        Dim MyCurrCodeDb As String = CurrCodeDb
        Dim MyCurrCodeCr As String = CurrCodeCr

        If InitFormulaEngine() Then
            ' PartnerDb and PartnerCr are passed directly without local copies. The remaining
            ' arguments keep the signature order, with the dates resolved.
            Return MyCalcEngine.TurnDbCrAn(PartnerDb, PartnerCr, MyDateBegin, MyDateEnd, MySyntAccountDb, MySyntAccountCr, MyCurrCodeDb, MyCurrCodeCr)
        Else
            Return 0
        End If

    End Function
    '=====================================================================================
    Public Function CurTurnDbCrAn(ByVal CurrCode As String,
                           ByVal PartnerDb As String,
                           ByVal PartnerCr As String,
                           Optional ByVal StartDate As Object = Nothing,
                           Optional ByVal EndDate As Object = Nothing,
                           Optional ByVal SyntAccountDb As String = "",
                           Optional ByVal SyntAccountCr As String = "") As Decimal Implements IAccountantExcelConnector.CurTurnDbCrAn

        ' A single required CurrCode is shared by both sides; CurTurnDbCrAnExt below takes a
        ' separate currency for each side.
        If CalcMode <> 0 OrElse Not IsConnected() Then Return 0

        Dim MySyntAccountDb As String = SyntAccountDb
        Dim MySyntAccountCr As String = SyntAccountCr
        Dim MyDateBegin As Object = If(IsNothing(StartDate), gDateBegin, StartDate)
        Dim MyDateEnd As Object = If(IsNothing(EndDate), gDateEnd, EndDate)
        Dim MyCurrCode As String = CurrCode

        If InitFormulaEngine() Then
            ' Currency first, then both partners, dates and the two accounts.
            Return MyCalcEngine.CurTurnDbCrAn(MyCurrCode, PartnerDb, PartnerCr, MyDateBegin, MyDateEnd, MySyntAccountDb, MySyntAccountCr)
        Else
            Return 0
        End If

    End Function
    '=====================================================================================
    Public Function CurTurnDbCrAnExt(ByVal PartnerDb As String,
                           ByVal PartnerCr As String,
                           ByVal CurrCodeDb As String,
                           ByVal CurrCodeCr As String,
                           Optional ByVal StartDate As Object = Nothing,
                           Optional ByVal EndDate As Object = Nothing,
                           Optional ByVal SyntAccountDb As String = "",
                           Optional ByVal SyntAccountCr As String = "") As Decimal Implements IAccountantExcelConnector.CurTurnDbCrAnExt
        ' Extended form of CurTurnDbCrAn: CurrCodeDb and CurrCodeCr are both required and are
        ' given separately.
        If CalcMode <> 0 OrElse Not IsConnected() Then Return 0

        Dim MySyntAccountDb As String = SyntAccountDb
        Dim MySyntAccountCr As String = SyntAccountCr
        Dim MyDateBegin As Object = If(IsNothing(StartDate), gDateBegin, StartDate)
        Dim MyDateEnd As Object = If(IsNothing(EndDate), gDateEnd, EndDate)
        Dim MyCurrCodeDb As String = CurrCodeDb
        Dim MyCurrCodeCr As String = CurrCodeCr

        If InitFormulaEngine() Then
            ' The arguments follow the signature order exactly, with only the dates substituted.
            Return MyCalcEngine.CurTurnDbCrAnExt(PartnerDb, PartnerCr, MyCurrCodeDb, MyCurrCodeCr, MyDateBegin, MyDateEnd, MySyntAccountDb, MySyntAccountCr)
        Else
            Return 0
        End If
    End Function
    '===================================================================================
    Public Function PartTurnCrByAn1(ByVal Partners As String,
                                    ByVal Analytic1 As String,
                                    Optional ByVal Analytic2 As String = "",
                                    Optional ByVal StartDate As Object = Nothing,
                                    Optional ByVal EndDate As Object = Nothing,
                                    Optional ByVal SyntAccount As String = "",
                                    Optional ByVal CurrCode As String = "") As Decimal Implements IAccountantExcelConnector.PartTurnCrByAn1

        ' Analytic1 is required and Analytic2 is optional ("" when omitted); both are forwarded as
        ' given to narrow the turnover within Partners.
        If CalcMode <> 0 OrElse Not IsConnected() Then Return 0

        Dim MyPartner As String = Partners
        Dim MyAnalytic1 As String = Analytic1
        Dim MyAnalytic2 As String = Analytic2
        Dim MyDateBegin As Object = If(IsNothing(StartDate), gDateBegin, StartDate)
        Dim MyDateEnd As Object = If(IsNothing(EndDate), gDateEnd, EndDate)
        Dim MySyntAccount As String = SyntAccount
        Dim MyCurrCode As String = CurrCode

        If InitFormulaEngine() Then
            ' SyntAccount is placed before the dates and CurrCode last, which differs from the
            ' signature where the dates come first.
            Return MyCalcEngine.PartTurnCrByAn1(MyPartner, MyAnalytic1, MyAnalytic2, MySyntAccount, MyDateBegin, MyDateEnd, MyCurrCode)
        Else
            Return 0
        End If

    End Function
    '=========================================================================================
    Public Function PartTurnCrByAn2(ByVal Partners As String,
                                    ByVal Analytic2 As String,
                                    Optional ByVal Analytic1 As String = "",
                                    Optional ByVal StartDate As Object = Nothing,
                                    Optional ByVal EndDate As Object = Nothing,
                                    Optional ByVal SyntAccount As String = "",
                                    Optional ByVal CurrCode As String = "") As Decimal Implements IAccountantExcelConnector.PartTurnCrByAn2

        ' Here Analytic2 is the required parameter and Analytic1 the optional one, the reverse of
        ' PartTurnCrByAn1.
        If CalcMode <> 0 OrElse Not IsConnected() Then Return 0

        Dim MyPartner As String = Partners
        Dim MyAnalytic1 As String = Analytic1
        Dim MyAnalytic2 As String = Analytic2
        Dim MyDateBegin As Object = If(IsNothing(StartDate), gDateBegin, StartDate)
        Dim MyDateEnd As Object = If(IsNothing(EndDate), gDateEnd, EndDate)
        Dim MySyntAccount As String = SyntAccount
        Dim MyCurrCode As String = CurrCode

        If InitFormulaEngine() Then
            ' Analytic2 is passed ahead of Analytic1, matching this method's own signature rather
            ' than PartTurnCrByAn1's order.
            Return MyCalcEngine.PartTurnCrByAn2(MyPartner, MyAnalytic2, MyAnalytic1, MySyntAccount, MyDateBegin, MyDateEnd, MyCurrCode)
        Else
            Return 0
        End If

    End Function
    '=========================================================================================
    Public Function PartTurnDbByAn1(ByVal Partners As String,
                                    ByVal Analytic1 As String,
                                    Optional ByVal Analytic2 As String = "",
                                    Optional ByVal StartDate As Object = Nothing,
                                    Optional ByVal EndDate As Object = Nothing,
                                    Optional ByVal SyntAccount As String = "",
                                    Optional ByVal CurrCode As String = "") As Decimal Implements IAccountantExcelConnector.PartTurnDbByAn1

        ' Same parameter layout as PartTurnCrByAn1, with Analytic1 required.
        If CalcMode <> 0 OrElse Not IsConnected() Then Return 0

        Dim MyPartner As String = Partners
        Dim MyAnalytic1 As String = Analytic1
        Dim MyAnalytic2 As String = Analytic2
        Dim MyDateBegin As Object = If(IsNothing(StartDate), gDateBegin, StartDate)
        Dim MyDateEnd As Object = If(IsNothing(EndDate), gDateEnd, EndDate)
        Dim MySyntAccount As String = SyntAccount
        Dim MyCurrCode As String = CurrCode

        If InitFormulaEngine() Then
            ' Same argument order as PartTurnCrByAn1's engine call: partner, Analytic1, Analytic2,
            ' account, dates, currency.
            Return MyCalcEngine.PartTurnDbByAn1(MyPartner, MyAnalytic1, MyAnalytic2, MySyntAccount, MyDateBegin, MyDateEnd, MyCurrCode)
        Else
            Return 0
        End If

    End Function
    '=========================================================================================
    Public Function PartTurnDbByAn2(ByVal Partners As String,
                                    ByVal Analytic1 As String,
                                    Optional ByVal Analytic2 As String = "",
                                    Optional ByVal StartDate As Object = Nothing,
                                    Optional ByVal EndDate As Object = Nothing,
                                    Optional ByVal SyntAccount As String = "",
                                    Optional ByVal CurrCode As String = "") As Decimal Implements IAccountantExcelConnector.PartTurnDbByAn2

        ' Analytic1 is required and Analytic2 optional, the same layout as PartTurnDbByAn1.
        If CalcMode <> 0 OrElse Not IsConnected() Then Return 0

        Dim MyPartner As String = Partners
        Dim MyAnalytic1 As String = Analytic1
        Dim MyAnalytic2 As String = Analytic2
        Dim MyDateBegin As Object = If(IsNothing(StartDate), gDateBegin, StartDate)
        Dim MyDateEnd As Object = If(IsNothing(EndDate), gDateEnd, EndDate)
        Dim MySyntAccount As String = SyntAccount
        Dim MyCurrCode As String = CurrCode

        If InitFormulaEngine() Then
            ' The analytics are forwarded in the order Analytic1, Analytic2, followed by account,
            ' dates and currency.
            Return MyCalcEngine.PartTurnDbByAn2(MyPartner, MyAnalytic1, MyAnalytic2, MySyntAccount, MyDateBegin, MyDateEnd, MyCurrCode)
        Else
            Return 0
        End If

    End Function
    ''' <summary>
    ''' Currency-first form of PartTurnCrByAn1: CurrCode is required and leads the signature, and
    ''' the engine call also puts it first.
    ''' </summary>
    Public Function CurPartTurnCrByAn1(ByVal CurrCode As String,
                                    ByVal Partners As String,
                                    ByVal Analytic1 As String,
                                    Optional ByVal Analytic2 As String = "",
                                    Optional ByVal StartDate As Object = Nothing,
                                    Optional ByVal EndDate As Object = Nothing,
                                    Optional ByVal SyntAccount As String = "") As Decimal Implements IAccountantExcelConnector.CurPartTurnCrByAn1

        ' Returns 0 when CalcMode is nonzero or there is no connection, the same as every turnover
        ' wrapper above.
        If CalcMode <> 0 OrElse Not IsConnected() Then Return 0

        Dim MyPartner As String = Partners
        Dim MyAnalytic1 As String = Analytic1
        Dim MyAnalytic2 As String = Analytic2
        Dim MyDateBegin As Object = If(IsNothing(StartDate), gDateBegin, StartDate)
        Dim MyDateEnd As Object = If(IsNothing(EndDate), gDateEnd, EndDate)
        Dim MySyntAccount As String = SyntAccount
        Dim MyCurrCode As String = CurrCode

        If InitFormulaEngine() Then
            ' Order passed: currency, partner, Analytic1, Analytic2, SyntAccount, then the
            ' resolved begin and end dates.
            Return MyCalcEngine.CurPartTurnCrByAn1(MyCurrCode, MyPartner, MyAnalytic1, MyAnalytic2, MySyntAccount, MyDateBegin, MyDateEnd)
        Else
            ' Reached only when InitFormulaEngine() reports failure, so a 0 here means no engine
            ' call was made.
            Return 0
        End If

    End Function
#End Region

End Class
