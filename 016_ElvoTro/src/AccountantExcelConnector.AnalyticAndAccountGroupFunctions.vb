' Worksheet functions that return balance and turnover figures by handing their arguments to the
' matching MyCalcEngine method. Each one follows the same path: it checks that CalcMode is 0 and a
' connection is open, fills in any missing dates from session-wide defaults, makes sure the
' formula engine is initialised, and then forwards the call. In any other state the result is 0,
' so these functions depend on callers setting CalcMode correctly around calculation runs.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Core.BusinessObjects
Imports QuataVik.Core.Utility
Imports Microsoft.Office.Interop.Excel

Partial Public Class AccountantExcelConnector

    Implements IAccountantExcelConnector

    ''' <summary>
    ''' The analytic codes, account list and currency are passed through unchanged. Only the date is
    ''' resolved here, so any filtering meaning of empty strings is decided inside MyCalcEngine.
    ''' </summary>
    Public Function RemDbAn1(ByVal Analytic1s As String,
                                     Optional ByVal SyntAccounts As String = "",
                                     Optional ByVal RemDate As Object = Nothing,
                                     Optional ByVal CurrCode As String = "") As Decimal Implements IAccountantExcelConnector.RemDbAn1



        ' The engine is only consulted when CalcMode is exactly 0 and IsConnected is true. Any
        ' other CalcMode value, or a closed connection, yields 0 without touching the engine.
        If CalcMode = 0 AndAlso IsConnected() Then
            ' An omitted RemDate falls back to gCurrentDate. A supplied value goes through CDate,
            ' so a date or date-like string converts, while a non-date value raises a conversion
            ' error.
            Dim vRemDate = If(IsNothing(RemDate), gCurrentDate, CDate(RemDate))
            Dim vCurrCode = CurrCode

            ' If InitFormulaEngine returns False, the assignment is skipped and the function
            ' returns Decimal's default of 0.
            If InitFormulaEngine() Then

                RemDbAn1 = MyCalcEngine.RemDbAn1(Analytic1s, SyntAccounts, vRemDate, vCurrCode)

            End If
        Else
            RemDbAn1 = 0
        End If

    End Function

    Public Function RemDbAn2(ByVal Analytic2s As String,
                             Optional ByVal SyntAccounts As String = "",
                             Optional ByVal RemDate As Object = Nothing,
                             Optional ByVal CurrCode As String = "") As Decimal Implements IAccountantExcelConnector.RemDbAn2


        If CalcMode = 0 AndAlso IsConnected() Then
            ' Same date fallback as RemDbAn1. Only the analytic list passed to the engine differs.
            Dim vRemDate = If(IsNothing(RemDate), gCurrentDate, CDate(RemDate))
            Dim vCurrCode = CurrCode

            If InitFormulaEngine() Then

                RemDbAn2 = MyCalcEngine.RemDbAn2(Analytic2s, SyntAccounts, vRemDate, vCurrCode)

            End If
        Else
            RemDbAn2 = 0
        End If

    End Function


    ''' <summary>
    ''' The two period bounds default independently. For example, supplying only EndDate uses
    ''' gDateBegin as the start and the supplied EndDate as the end.
    ''' </summary>
    Public Function TurnCrAccGr(ByVal SyntAccounts As String,
                            Optional ByVal StartDate As Object = Nothing,
                            Optional ByVal EndDate As Object = Nothing,
                            Optional ByVal CurrCode As String = "",
                            Optional ByVal Analytic1 As String = "",
                            Optional ByVal Analytic2 As String = "") As Decimal Implements IAccountantExcelConnector.TurnCrAccGr
        If CalcMode = 0 AndAlso IsConnected() Then
            Dim vStartDate = If(IsNothing(StartDate), gDateBegin, CDate(StartDate))
            Dim vEndDate = If(IsNothing(EndDate), gDateEnd, CDate(EndDate))
            If InitFormulaEngine() Then

                ' CurrCode, Analytic1 and Analytic2 are forwarded as given, including their empty
                ' defaults.
                TurnCrAccGr = MyCalcEngine.TurnCrAccGr(SyntAccounts, vStartDate, vEndDate, CurrCode, Analytic1, Analytic2)
            End If
        Else
            TurnCrAccGr = 0
        End If
    End Function

    Public Function TurnDbAccGr(ByVal SyntAccounts As String,
                        Optional ByVal StartDate As Object = Nothing,
                        Optional ByVal EndDate As Object = Nothing,
                        Optional ByVal CurrCode As String = "",
                        Optional ByVal Analytic1 As String = "",
                        Optional ByVal Analytic2 As String = "") As Decimal Implements IAccountantExcelConnector.TurnDbAccGr
        If CalcMode = 0 AndAlso IsConnected() Then
            Dim vStartDate = If(IsNothing(StartDate), gDateBegin, CDate(StartDate))
            Dim vEndDate = If(IsNothing(EndDate), gDateEnd, CDate(EndDate))
            If InitFormulaEngine() Then
                ' Mirrors TurnCrAccGr with the same defaults, calling the engine's TurnDbAccGr
                ' instead.
                TurnDbAccGr = MyCalcEngine.TurnDbAccGr(SyntAccounts, vStartDate, vEndDate, CurrCode, Analytic1, Analytic2)
            End If
        Else
            TurnDbAccGr = 0
        End If
    End Function

    ''' <summary>
    ''' Takes a separate account, currency and analytic pair for each of the Db and Cr sides. The
    ''' date range is shared by both sides.
    ''' </summary>
    Public Function TurnDbCrAccGr(ByVal SyntAccountDb As String, ByVal SyntAccountCr As String,
                         Optional ByVal StartDate As Object = Nothing,
                         Optional ByVal EndDate As Object = Nothing,
                         Optional ByVal CurrCodeDb As String = "",
                         Optional ByVal CurrCodeCr As String = "",
                         Optional ByVal Analytic1Db As String = "",
                         Optional ByVal Analytic2Db As String = "",
                         Optional ByVal Analytic1Cr As String = "",
                         Optional ByVal Analytic2Cr As String = "") _
                         As Decimal Implements IAccountantExcelConnector.TurnDbCrAccGr
        If CalcMode = 0 AndAlso IsConnected() Then

            Dim vStartDate = If(IsNothing(StartDate), gDateBegin, CDate(StartDate))
            Dim vEndDate = If(IsNothing(EndDate), gDateEnd, CDate(EndDate))

            If InitFormulaEngine() Then

                ' The argument order must match the engine signature exactly, because all eight
                ' string parameters have the same type and a swap would not be caught at compile
                ' time.
                TurnDbCrAccGr = MyCalcEngine.TurnDbCrAccGr(SyntAccountDb, SyntAccountCr, vStartDate, vEndDate,
                                                           CurrCodeDb, CurrCodeCr, Analytic1Db, Analytic2Db,
                                                           Analytic1Cr, Analytic2Cr)

            End If
        Else
            TurnDbCrAccGr = 0
        End If
    End Function


End Class
