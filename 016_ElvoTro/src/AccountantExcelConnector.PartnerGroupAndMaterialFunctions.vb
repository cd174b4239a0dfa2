' Exposes partner, partner-group and material balance and turnover figures as worksheet-callable
' functions, each forwarding to the engine method of the same name on MyCalcEngine. Every public
' function takes the same path. It returns 0 while CalcMode is set or no connection exists, fills
' omitted dates from the shared gCurrentDate, gDateBegin or gDateEnd values, then calls
' InitFormulaEngine and delegates only when that succeeds. Single-date functions turn their date
' into a Date before delegating, while period functions pass start and end to the engine as
' Object. Every failure path yields 0, so a zero result alone does not show whether the engine
' ran.
Imports AccountantGE.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects

Partial Public Class AccountantExcelConnector
    Implements IAccountantExcelConnector

    ''' <summary>
    ''' Works from a currency code and a partner list for one date. SyntAccount is optional, and its
    ''' empty default reaches the engine unchanged, so the engine decides how an empty account
    ''' filter is treated.
    ''' </summary>
    Public Function CurRemDbAn(CurrCode As String, Partners As String, Optional RemDate As Object = Nothing, Optional SyntAccount As String = "") As Decimal Implements IAccountantExcelConnector.CurRemDbAn
        ' OrElse short-circuits, so IsConnected is not consulted while CalcMode is True. Either
        ' condition returns 0 before any argument is converted, so a malformed RemDate raises no
        ' error in those states.
        If CalcMode OrElse Not IsConnected() Then Return 0
        Dim lPartners As String = Partners
        ' An omitted argument arrives as Nothing and becomes gCurrentDate. A Date passes through,
        ' and text goes through CDate with the current culture's parsing rules. A value CDate
        ' cannot handle throws InvalidCastException here, before InitFormulaEngine runs.
        Dim lRemDate As Date = CDate(If(IsNothing(RemDate), gCurrentDate, RemDate))
        Dim lSyntAccount As String = SyntAccount
        Dim lCurrCode As String = CurrCode
        ' InitFormulaEngine has to report success before MyCalcEngine is used. On failure the
        ' result is 0, the same value as a genuine zero balance.
        If InitFormulaEngine() Then
            ' This engine overload takes SyntAccount before the date, while CurRemCrByAnGroup and
            ' CurRemDbByAnGroup pass the date first. Match each call's argument order to its own
            ' engine signature rather than copying it between functions.
            Return MyCalcEngine.CurRemDbAn(lCurrCode, lPartners, lSyntAccount, lRemDate)
        Else
            ' Returning 0 here, rather than raising, keeps the worksheet cell numeric when the
            ' engine cannot be prepared.
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Takes a partner-group list instead of individual partners. Currency is the last optional
    ''' argument here, while the Cur-prefixed variants take it first and require it.
    ''' </summary>
    Public Function RemCrByAnGroup(PartnerGroups As String, Optional RemDate As Object = Nothing, Optional SyntAccount As String = "", Optional CurrCode As String = "") As Decimal Implements IAccountantExcelConnector.RemCrByAnGroup
        ' Same guard as CurRemDbAn: CalcMode is checked first and the connection only when
        ' CalcMode is False, and either one stops the call with 0.
        If CalcMode OrElse Not IsConnected() Then Return 0
        Dim lPartnerGroups As String = PartnerGroups
        ' Same date rule as CurRemDbAn. Nothing becomes gCurrentDate and anything else goes
        ' through CDate, so the engine always receives a Date value.
        Dim lRemDate As Date = CDate(If(IsNothing(RemDate), gCurrentDate, RemDate))
        Dim lSyntAccount As String = SyntAccount
        Dim lCurrCode As String = CurrCode
        If InitFormulaEngine() Then
            ' The engine receives groups, date, account and currency in the same order as the
            ' public signature. An empty CurrCode is forwarded as it stands.
            Return MyCalcEngine.RemCrByAnGroup(lPartnerGroups, lRemDate, lSyntAccount, lCurrCode)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Built exactly like RemCrByAnGroup and differs only in the engine method it reaches. A change
    ''' to the guard or date defaulting in one of these functions needs mirroring in the others.
    ''' </summary>
    Public Function RemCrByAnGroupS(PartnerGroups As String, Optional RemDate As Object = Nothing, Optional SyntAccount As String = "", Optional CurrCode As String = "") As Decimal Implements IAccountantExcelConnector.RemCrByAnGroupS
        If CalcMode OrElse Not IsConnected() Then Return 0
        Dim lPartnerGroups As String = PartnerGroups
        ' The date is converted before engine initialisation, so a bad RemDate throws even when
        ' the engine could not have been prepared.
        Dim lRemDate As Date = CDate(If(IsNothing(RemDate), gCurrentDate, RemDate))
        Dim lSyntAccount As String = SyntAccount
        Dim lCurrCode As String = CurrCode
        If InitFormulaEngine() Then
            ' Argument order is groups, date, account, currency, matching RemCrByAnGroup.
            Return MyCalcEngine.RemCrByAnGroupS(lPartnerGroups, lRemDate, lSyntAccount, lCurrCode)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Same parameter set and defaults as RemCrByAnGroup. Only the engine method differs, so
    ''' callers switch between them without changing arguments.
    ''' </summary>
    Public Function RemDbByAnGroup(PartnerGroups As String, Optional RemDate As Object = Nothing, Optional SyntAccount As String = "", Optional CurrCode As String = "") As Decimal Implements IAccountantExcelConnector.RemDbByAnGroup
        If CalcMode OrElse Not IsConnected() Then Return 0
        Dim lPartnerGroups As String = PartnerGroups
        Dim lRemDate As Date = CDate(If(IsNothing(RemDate), gCurrentDate, RemDate))
        Dim lSyntAccount As String = SyntAccount
        Dim lCurrCode As String = CurrCode
        If InitFormulaEngine() Then
            ' Optional values left at their defaults still reach the engine. For example, a call
            ' with only PartnerGroups passes gCurrentDate, an empty SyntAccount and an empty
            ' CurrCode.
            Return MyCalcEngine.RemDbByAnGroup(lPartnerGroups, lRemDate, lSyntAccount, lCurrCode)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Shares the guard, date handling and argument order of RemDbByAnGroup and forwards to the
    ''' engine's S-suffixed method.
    ''' </summary>
    Public Function RemDbByAnGroupS(PartnerGroups As String, Optional RemDate As Object = Nothing, Optional SyntAccount As String = "", Optional CurrCode As String = "") As Decimal Implements IAccountantExcelConnector.RemDbByAnGroupS
        If CalcMode OrElse Not IsConnected() Then Return 0
        Dim lPartnerGroups As String = PartnerGroups
        Dim lRemDate As Date = CDate(If(IsNothing(RemDate), gCurrentDate, RemDate))
        Dim lSyntAccount As String = SyntAccount
        Dim lCurrCode As String = CurrCode
        If InitFormulaEngine() Then
            ' As in the other group functions, the group list string goes to the engine without
            ' splitting or trimming.
            Return MyCalcEngine.RemDbByAnGroupS(lPartnerGroups, lRemDate, lSyntAccount, lCurrCode)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' CurrCode comes first and has no default, so a worksheet call must supply it.
    ''' </summary>
    Public Function CurRemCrByAnGroup(CurrCode As String, PartnerGroups As String, Optional RemDate As Object = Nothing, Optional SyntAccount As String = "") As Decimal Implements IAccountantExcelConnector.CurRemCrByAnGroup
        If CalcMode OrElse Not IsConnected() Then Return 0
        Dim lPartnerGroups As String = PartnerGroups
        Dim lRemDate As Date = CDate(If(IsNothing(RemDate), gCurrentDate, RemDate))
        Dim lSyntAccount As String = SyntAccount
        Dim lCurrCode As String = CurrCode
        If InitFormulaEngine() Then
            ' The engine receives currency, groups, date and account, in that order, which differs
            ' from CurRemDbAn's placement of SyntAccount.
            Return MyCalcEngine.CurRemCrByAnGroup(lCurrCode, lPartnerGroups, lRemDate, lSyntAccount)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Mirrors CurRemCrByAnGroup with the same required currency and optional date and account.
    ''' </summary>
    Public Function CurRemDbByAnGroup(CurrCode As String, PartnerGroups As String, Optional RemDate As Object = Nothing, Optional SyntAccount As String = "") As Decimal Implements IAccountantExcelConnector.CurRemDbByAnGroup
        If CalcMode OrElse Not IsConnected() Then Return 0
        Dim lPartnerGroups As String = PartnerGroups
        Dim lRemDate As Date = CDate(If(IsNothing(RemDate), gCurrentDate, RemDate))
        Dim lSyntAccount As String = SyntAccount
        Dim lCurrCode As String = CurrCode
        If InitFormulaEngine() Then
            ' Same argument order as CurRemCrByAnGroup: currency, groups, date, account.
            Return MyCalcEngine.CurRemDbByAnGroup(lCurrCode, lPartnerGroups, lRemDate, lSyntAccount)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Material remainder as of RemDate, with the date defaulting to gCurrentDate. SummaType
    ''' defaults to NCCSumm when omitted, and Storages is passed through as given, including the
    ''' empty default.
    ''' </summary>
    Public Function MTRemSum(Materials As String, Optional RemDate As Object = Nothing, Optional Storages As String = "", Optional SummaType As QuataVik.Accountant.BusinessObjects.Common.CommonConst.SummaTypes = QuataVik.Accountant.BusinessObjects.Common.CommonConst.SummaTypes.NCCSumm) As Decimal Implements IAccountantExcelConnector.MTRemSum
        If CalcMode OrElse Not IsConnected() Then Return 0
        ' No CDate is written here. The If expression yields an Object, and assigning it to a Date
        ' relies on implicit conversion, so an unconvertible value still fails at this line.
        Dim lRemDate As Date = If(IsNothing(RemDate), gCurrentDate, RemDate)
        If InitFormulaEngine() Then
            ' Materials and Storages go to the engine untouched; only the date is normalised here.
            Return MyCalcEngine.MTRemSum(Materials, lRemDate, Storages, SummaType)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Group counterpart of MTRemSum, with identical defaults: the date falls back to gCurrentDate,
    ''' Storages to empty and SummaType to NCCSumm.
    ''' </summary>
    Public Function MTGroupRemSum(MTGroups As String, Optional RemDate As Object = Nothing, Optional Storages As String = "", Optional SummaType As QuataVik.Accountant.BusinessObjects.Common.CommonConst.SummaTypes = QuataVik.Accountant.BusinessObjects.Common.CommonConst.SummaTypes.NCCSumm) As Decimal Implements IAccountantExcelConnector.MTGroupRemSum
        If CalcMode OrElse Not IsConnected() Then Return 0
        Dim lRemDate As Date = If(IsNothing(RemDate), gCurrentDate, RemDate)
        If InitFormulaEngine() Then
            ' MTGroups is forwarded as one string, with any list parsing left to the engine.
            Return MyCalcEngine.MTGroupRemSum(MTGroups, lRemDate, Storages, SummaType)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' The count variants have no SummaType, so this engine call has one argument fewer than
    ''' MTRemSum.
    ''' </summary>
    Public Function MTRemCount(Materials As String, Optional RemDate As Object = Nothing, Optional Storages As String = "") As Decimal Implements IAccountantExcelConnector.MTRemCount
        If CalcMode OrElse Not IsConnected() Then Return 0
        ' The result is still declared Decimal, so the engine's count can be fractional rather
        ' than a whole number.
        Dim lRemDate As Date = If(IsNothing(RemDate), gCurrentDate, RemDate)
        If InitFormulaEngine() Then
            Return MyCalcEngine.MTRemCount(Materials, lRemDate, Storages)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Group form of MTRemCount, with the same three engine arguments.
    ''' </summary>
    Public Function MTGroupRemCount(MTGroups As String, Optional RemDate As Object = Nothing, Optional Storages As String = "") As Decimal Implements IAccountantExcelConnector.MTGroupRemCount
        If CalcMode OrElse Not IsConnected() Then Return 0
        Dim lRemDate As Date = If(IsNothing(RemDate), gCurrentDate, RemDate)
        If InitFormulaEngine() Then
            Return MyCalcEngine.MTGroupRemCount(MTGroups, lRemDate, Storages)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' PriceType is required and comes before Materials. The engine receives the arguments in the
    ''' order of the signature.
    ''' </summary>
    Public Function MTRemPriceSum(PriceType As String, Materials As String, Optional RemDate As Object = Nothing, Optional Storages As String = "") As Decimal Implements IAccountantExcelConnector.MTRemPriceSum
        If CalcMode OrElse Not IsConnected() Then Return 0
        Dim lRemDate As Date = If(IsNothing(RemDate), gCurrentDate, RemDate)
        If InitFormulaEngine() Then
            ' No SummaType is passed. The price type is the only valuation input this function
            ' forwards.
            Return MyCalcEngine.MTRemPriceSum(PriceType, Materials, lRemDate, Storages)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Parameter names are lower case here, and date is bracketed because it is a reserved word in
    ''' Visual Basic.
    ''' </summary>
    Public Function GetMTPriceByPriceType(material As String, priceType As String, Optional [date] As Object = Nothing) As Decimal Implements IAccountantExcelConnector.GetMTPriceByPriceType
        If CalcMode OrElse Not IsConnected() Then Return 0
        ' lDate is inferred as Object because the If mixes gCurrentDate with an Object argument.
        ' Conversion is deferred to the CDate at the engine call, so a bad date throws only after
        ' InitFormulaEngine has succeeded.
        Dim lDate = If(IsNothing([date]), gCurrentDate, [date])
        If InitFormulaEngine() Then
            ' The date is the only argument converted here; material and priceType go through
            ' unchanged.
            Return MyCalcEngine.GetMTPriceByPriceType(material, priceType, CDate(lDate))
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Group counterpart of MTRemPriceSum, with PriceType required and placed first.
    ''' </summary>
    Public Function MTGroupRemPriceSum(PriceType As String, MTGroups As String, Optional RemDate As Object = Nothing, Optional Storages As String = "") As Decimal Implements IAccountantExcelConnector.MTGroupRemPriceSum
        If CalcMode OrElse Not IsConnected() Then Return 0
        Dim lRemDate As Date = If(IsNothing(RemDate), gCurrentDate, RemDate)
        If InitFormulaEngine() Then
            Return MyCalcEngine.MTGroupRemPriceSum(PriceType, MTGroups, lRemDate, Storages)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Period functions default a missing start to gDateBegin and a missing end to gDateEnd
    ''' independently. Omitting only EndDate still keeps the StartDate that was given.
    ''' </summary>
    Public Function MTTurnInSum(Materials As String, Optional StartDate As Object = Nothing, Optional EndDate As Object = Nothing, Optional Storages As String = "", Optional SyntAccounts As String = "", Optional SummaType As QuataVik.Accountant.BusinessObjects.Common.CommonConst.SummaTypes = QuataVik.Accountant.BusinessObjects.Common.CommonConst.SummaTypes.NCCSumm) As Decimal Implements IAccountantExcelConnector.MTTurnInSum
        If CalcMode OrElse Not IsConnected() Then Return 0
        ' Dates stay typed as Object and reach the engine unconverted, so checking and converting
        ' a supplied value is left to MyCalcEngine.
        Dim lStartDate As Object = If(IsNothing(StartDate), gDateBegin, StartDate)
        Dim lEndDate As Object = If(IsNothing(EndDate), gDateEnd, EndDate)
        If InitFormulaEngine() Then
            ' For example, a call with only Materials passes gDateBegin, gDateEnd, empty Storages,
            ' empty SyntAccounts and NCCSumm.
            Return MyCalcEngine.MTTurnInSum(Materials, lStartDate, lEndDate, Storages, SyntAccounts, SummaType)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Group form of MTTurnInSum. Defaults and argument order are identical, with MTGroups in place
    ''' of Materials.
    ''' </summary>
    Public Function MTGroupTurnInSum(MTGroups As String, Optional StartDate As Object = Nothing, Optional EndDate As Object = Nothing, Optional Storages As String = "", Optional SyntAccounts As String = "", Optional SummaType As QuataVik.Accountant.BusinessObjects.Common.CommonConst.SummaTypes = QuataVik.Accountant.BusinessObjects.Common.CommonConst.SummaTypes.NCCSumm) As Decimal Implements IAccountantExcelConnector.MTGroupTurnInSum
        If CalcMode OrElse Not IsConnected() Then Return 0
        Dim lStartDate As Object = If(IsNothing(StartDate), gDateBegin, StartDate)
        Dim lEndDate As Object = If(IsNothing(EndDate), gDateEnd, EndDate)
        If InitFormulaEngine() Then
            Return MyCalcEngine.MTGroupTurnInSum(MTGroups, lStartDate, lEndDate, Storages, SyntAccounts, SummaType)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Same period and filter defaults as MTTurnInSum but without SummaType.
    ''' </summary>
    Public Function MTTurnInCount(Materials As String, Optional StartDate As Object = Nothing, Optional EndDate As Object = Nothing, Optional Storages As String = "", Optional SyntAccounts As String = "") As Decimal Implements IAccountantExcelConnector.MTTurnInCount
        If CalcMode OrElse Not IsConnected() Then Return 0
        Dim lStartDate As Object = If(IsNothing(StartDate), gDateBegin, StartDate)
        Dim lEndDate As Object = If(IsNothing(EndDate), gDateEnd, EndDate)
        If InitFormulaEngine() Then
            ' The engine receives five arguments: materials, start, end, storages and accounts.
            Return MyCalcEngine.MTTurnInCount(Materials, lStartDate, lEndDate, Storages, SyntAccounts)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Group form of MTTurnInCount.
    ''' </summary>
    Public Function MTGroupTurnInCount(MTGroups As String, Optional StartDate As Object = Nothing, Optional EndDate As Object = Nothing, Optional Storages As String = "", Optional SyntAccounts As String = "") As Decimal Implements IAccountantExcelConnector.MTGroupTurnInCount
        If CalcMode OrElse Not IsConnected() Then Return 0
        Dim lStartDate As Object = If(IsNothing(StartDate), gDateBegin, StartDate)
        Dim lEndDate As Object = If(IsNothing(EndDate), gDateEnd, EndDate)
        If InitFormulaEngine() Then
            Return MyCalcEngine.MTGroupTurnInCount(MTGroups, lStartDate, lEndDate, Storages, SyntAccounts)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Same structure as MTTurnInSum, calling the engine's out-direction method instead.
    ''' </summary>
    Public Function MTTurnOutSum(Materials As String, Optional StartDate As Object = Nothing, Optional EndDate As Object = Nothing, Optional Storages As String = "", Optional SyntAccounts As String = "", Optional SummaType As QuataVik.Accountant.BusinessObjects.Common.CommonConst.SummaTypes = QuataVik.Accountant.BusinessObjects.Common.CommonConst.SummaTypes.NCCSumm) As Decimal Implements IAccountantExcelConnector.MTTurnOutSum
        If CalcMode OrElse Not IsConnected() Then Return 0
        Dim lStartDate As Object = If(IsNothing(StartDate), gDateBegin, StartDate)
        Dim lEndDate As Object = If(IsNothing(EndDate), gDateEnd, EndDate)
        If InitFormulaEngine() Then
            ' Argument order matches MTTurnInSum exactly, so the two can be swapped at the call
            ' site.
            Return MyCalcEngine.MTTurnOutSum(Materials, lStartDate, lEndDate, Storages, SyntAccounts, SummaType)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Group form of MTTurnOutSum with identical defaults.
    ''' </summary>
    Public Function MTGroupTurnOutSum(MTGroups As String, Optional StartDate As Object = Nothing, Optional EndDate As Object = Nothing, Optional Storages As String = "", Optional SyntAccounts As String = "", Optional SummaType As QuataVik.Accountant.BusinessObjects.Common.CommonConst.SummaTypes = QuataVik.Accountant.BusinessObjects.Common.CommonConst.SummaTypes.NCCSumm) As Decimal Implements IAccountantExcelConnector.MTGroupTurnOutSum
        If CalcMode OrElse Not IsConnected() Then Return 0
        Dim lStartDate As Object = If(IsNothing(StartDate), gDateBegin, StartDate)
        Dim lEndDate As Object = If(IsNothing(EndDate), gDateEnd, EndDate)
        If InitFormulaEngine() Then
            Return MyCalcEngine.MTGroupTurnOutSum(MTGroups, lStartDate, lEndDate, Storages, SyntAccounts, SummaType)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Count form of MTTurnOutSum, without SummaType.
    ''' </summary>
    Public Function MTTurnOutCount(Materials As String, Optional StartDate As Object = Nothing, Optional EndDate As Object = Nothing, Optional Storages As String = "", Optional SyntAccounts As String = "") As Decimal Implements IAccountantExcelConnector.MTTurnOutCount
        If CalcMode OrElse Not IsConnected() Then Return 0
        Dim lStartDate As Object = If(IsNothing(StartDate), gDateBegin, StartDate)
        Dim lEndDate As Object = If(IsNothing(EndDate), gDateEnd, EndDate)
        If InitFormulaEngine() Then
            Return MyCalcEngine.MTTurnOutCount(Materials, lStartDate, lEndDate, Storages, SyntAccounts)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Group form of MTTurnOutCount.
    ''' </summary>
    Public Function MTGroupTurnOutCount(MTGroups As String, Optional StartDate As Object = Nothing, Optional EndDate As Object = Nothing, Optional Storages As String = "", Optional SyntAccounts As String = "") As Decimal Implements IAccountantExcelConnector.MTGroupTurnOutCount
        If CalcMode OrElse Not IsConnected() Then Return 0
        Dim lStartDate As Object = If(IsNothing(StartDate), gDateBegin, StartDate)
        Dim lEndDate As Object = If(IsNothing(EndDate), gDateEnd, EndDate)
        If InitFormulaEngine() Then
            Return MyCalcEngine.MTGroupTurnOutCount(MTGroups, lStartDate, lEndDate, Storages, SyntAccounts)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' OpType is required and placed second. These functions take no SyntAccounts filter, unlike
    ''' the in and out turnover functions.
    ''' </summary>
    Public Function MTTurnOperSum(Materials As String, OpType As String, Optional StartDate As Object = Nothing, Optional EndDate As Object = Nothing, Optional Storages As String = "", Optional SummaType As QuataVik.Accountant.BusinessObjects.Common.CommonConst.SummaTypes = QuataVik.Accountant.BusinessObjects.Common.CommonConst.SummaTypes.NCCSumm) As Decimal Implements IAccountantExcelConnector.MTTurnOperSum
        If CalcMode OrElse Not IsConnected() Then Return 0
        Dim lStartDate As Object = If(IsNothing(StartDate), gDateBegin, StartDate)
        Dim lEndDate As Object = If(IsNothing(EndDate), gDateEnd, EndDate)
        If InitFormulaEngine() Then
            ' The engine receives materials, operation type, start, end, storages and SummaType.
            Return MyCalcEngine.MTTurnOperSum(Materials, OpType, lStartDate, lEndDate, Storages, SummaType)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Group form of MTTurnOperSum, keeping OpType second.
    ''' </summary>
    Public Function MTGroupTurnOperSum(MTGroups As String, OpType As String, Optional StartDate As Object = Nothing, Optional EndDate As Object = Nothing, Optional Storages As String = "", Optional SummaType As QuataVik.Accountant.BusinessObjects.Common.CommonConst.SummaTypes = QuataVik.Accountant.BusinessObjects.Common.CommonConst.SummaTypes.NCCSumm) As Decimal Implements IAccountantExcelConnector.MTGroupTurnOperSum
        If CalcMode OrElse Not IsConnected() Then Return 0
        Dim lStartDate As Object = If(IsNothing(StartDate), gDateBegin, StartDate)
        Dim lEndDate As Object = If(IsNothing(EndDate), gDateEnd, EndDate)
        If InitFormulaEngine() Then
            Return MyCalcEngine.MTGroupTurnOperSum(MTGroups, OpType, lStartDate, lEndDate, Storages, SummaType)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Count form of MTTurnOperSum, without SummaType.
    ''' </summary>
    Public Function MTTurnOperCount(Materials As String, OpType As String, Optional StartDate As Object = Nothing, Optional EndDate As Object = Nothing, Optional Storages As String = "") As Decimal Implements IAccountantExcelConnector.MTTurnOperCount
        If CalcMode OrElse Not IsConnected() Then Return 0
        Dim lStartDate As Object = If(IsNothing(StartDate), gDateBegin, StartDate)
        Dim lEndDate As Object = If(IsNothing(EndDate), gDateEnd, EndDate)
        If InitFormulaEngine() Then
            Return MyCalcEngine.MTTurnOperCount(Materials, OpType, lStartDate, lEndDate, Storages)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Group form of MTTurnOperCount.
    ''' </summary>
    Public Function MTGroupTurnOperCount(MTGroups As String, OpType As String, Optional StartDate As Object = Nothing, Optional EndDate As Object = Nothing, Optional Storages As String = "") As Decimal Implements IAccountantExcelConnector.MTGroupTurnOperCount
        If CalcMode OrElse Not IsConnected() Then Return 0
        Dim lStartDate As Object = If(IsNothing(StartDate), gDateBegin, StartDate)
        Dim lEndDate As Object = If(IsNothing(EndDate), gDateEnd, EndDate)
        If InitFormulaEngine() Then
            Return MyCalcEngine.MTGroupTurnOperCount(MTGroups, OpType, lStartDate, lEndDate, Storages)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' StorageIn and StorageOut are both required and replace the Storages list used elsewhere. The
    ''' engine receives StorageIn before StorageOut, as in the signature.
    ''' </summary>
    Public Function MTMoveSum(Materials As String, StorageIn As String, StorageOut As String, Optional StartDate As Object = Nothing,
                              Optional EndDate As Object = Nothing,
                              Optional SummaType As QuataVik.Accountant.BusinessObjects.Common.CommonConst.SummaTypes = QuataVik.Accountant.BusinessObjects.Common.CommonConst.SummaTypes.NCCSumm) As Decimal Implements IAccountantExcelConnector.MTMoveSum
        If CalcMode OrElse Not IsConnected() Then Return 0
        Dim lStartDate As Object = If(IsNothing(StartDate), gDateBegin, StartDate)
        Dim lEndDate As Object = If(IsNothing(EndDate), gDateEnd, EndDate)
        If InitFormulaEngine() Then
            ' Only the two period dates are defaulted; both storage arguments go through exactly
            ' as given.
            Return MyCalcEngine.MTMoveSum(Materials, StorageIn, StorageOut, lStartDate, lEndDate, SummaType)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Group form of MTMoveSum with the same required storages.
    ''' </summary>
    Public Function MTGroupMoveSum(MTGroups As String, StorageIn As String, StorageOut As String, Optional StartDate As Object = Nothing, Optional EndDate As Object = Nothing, Optional SummaType As QuataVik.Accountant.BusinessObjects.Common.CommonConst.SummaTypes = QuataVik.Accountant.BusinessObjects.Common.CommonConst.SummaTypes.NCCSumm) As Decimal Implements IAccountantExcelConnector.MTGroupMoveSum
        If CalcMode OrElse Not IsConnected() Then Return 0
        Dim lStartDate As Object = If(IsNothing(StartDate), gDateBegin, StartDate)
        Dim lEndDate As Object = If(IsNothing(EndDate), gDateEnd, EndDate)
        If InitFormulaEngine() Then
            Return MyCalcEngine.MTGroupMoveSum(MTGroups, StorageIn, StorageOut, lStartDate, lEndDate, SummaType)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Count form of MTMoveSum, without SummaType.
    ''' </summary>
    Public Function MTMoveCount(Materials As String, StorageIn As String, StorageOut As String, Optional StartDate As Object = Nothing, Optional EndDate As Object = Nothing) As Decimal Implements IAccountantExcelConnector.MTMoveCount
        If CalcMode OrElse Not IsConnected() Then Return 0
        Dim lStartDate As Object = If(IsNothing(StartDate), gDateBegin, StartDate)
        Dim lEndDate As Object = If(IsNothing(EndDate), gDateEnd, EndDate)
        If InitFormulaEngine() Then
            Return MyCalcEngine.MTMoveCount(Materials, StorageIn, StorageOut, lStartDate, lEndDate)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Group form of MTMoveCount.
    ''' </summary>
    Public Function MTGroupMoveCount(MTGroups As String, StorageIn As String, StorageOut As String, Optional StartDate As Object = Nothing, Optional EndDate As Object = Nothing) As Decimal Implements IAccountantExcelConnector.MTGroupMoveCount
        If CalcMode OrElse Not IsConnected() Then Return 0
        Dim lStartDate As Object = If(IsNothing(StartDate), gDateBegin, StartDate)
        Dim lEndDate As Object = If(IsNothing(EndDate), gDateEnd, EndDate)
        If InitFormulaEngine() Then
            Return MyCalcEngine.MTGroupMoveCount(MTGroups, StorageIn, StorageOut, lStartDate, lEndDate)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Besides the period and storage filters, it takes a Partners list, forwarded with its empty
    ''' default.
    ''' </summary>
    Public Function MTSaleSum(Materials As String, Optional StartDate As Object = Nothing, Optional EndDate As Object = Nothing, Optional Storages As String = "", Optional Partners As String = "", Optional SummaType As QuataVik.Accountant.BusinessObjects.Common.CommonConst.SummaTypes = QuataVik.Accountant.BusinessObjects.Common.CommonConst.SummaTypes.NCCSumm) As Decimal Implements IAccountantExcelConnector.MTSaleSum
        If CalcMode OrElse Not IsConnected() Then Return 0
        Dim lStartDate As Object = If(IsNothing(StartDate), gDateBegin, StartDate)
        Dim lEndDate As Object = If(IsNothing(EndDate), gDateEnd, EndDate)
        If InitFormulaEngine() Then
            ' A literal False is passed ahead of Materials, so this function always calls the
            ' engine with that flag fixed. Other settings of that flag cannot be reached through
            ' this method.
            Return MyCalcEngine.MTSaleSum(False, Materials, lStartDate, lEndDate, Storages, Partners, SummaType)
        Else
            Return 0
        End If
    End Function

End Class
