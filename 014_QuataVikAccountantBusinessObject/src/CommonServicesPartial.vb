' Computes partner balances on synthetic accounts, using stored procedures and built SQL over the
' connection and report timeout that myBOS supplies. GetRemByPartAndAnalyticsForAccNetting takes a
' balance from ExistRemByAnalytics and subtracts turnover, summed by a procedure chosen from the
' partner and analytics given. GetPartnerRemByDate combines GetRemByPartner,
' GetInitRemOptionalAnalytics and GetTurnByPartner, then walks turnover grouped by date to split a
' balance into dated PartnerRemByDate entries. CreateRSForPartRem returns an unexecuted command
' that yields partner, account and currency remainders as of a date: stored remainders minus the
' entries posted after that date. Currency filters compare trimmed codes, and a blank code accepts
' every currency.
Imports QuataVik.Accountant.Core.SchemeObject
Imports QuataVik.Core
Imports QuataVik.Accountant.Core.ObjDefManager
Imports System.Text
Imports System.Data.SqlClient

Partial Public Class CommonServices

    Inherits CommonServicesBase


#Region "Functions for Analitic settlement"

    ''' <summary>
    ''' Returns synthetic account, partner, analytics, currency and balance remains as of the specified date. 
    ''' Taking into account of turnover after the specified date. 
    ''' For Analytic sttement.
    ''' </summary>
    Public Sub GetRemByPartAndAnalyticsForAccNetting(ByVal SyntheticAcc As String, _
                                                        ByVal intPartID As Int32, _
                                                        ByVal Analytic1 As String, _
                                                        ByVal Analytic2 As String, _
                                                        ByVal CurrCode As String, _
                                                        ByVal dRemDate As Date, _
                                                        ByVal BaseISN As System.Guid, _
                                                        ByRef dRemCurr As Decimal, _
                                                        ByRef dRemNCC As Decimal)

        ' Running totals over the matching turnover rows: dRem collects CURSUMM and dRemValuta
        ' collects SUMM; they are subtracted from the outputs at the end.
        Dim dRem As Decimal = 0
        Dim dRemValuta As Decimal = 0
        ' The outputs start at zero, and that is what the caller gets when SyntheticAcc is blank,
        ' because the whole body below is then skipped.
        dRemCurr = 0
        dRemNCC = 0
        '----- Данные из карточек на дату -------------------------------------------------------------
        CurrCode = CurrCode.Trim()                 'CurrCode экстендер
        ' CurrCode is trimmed just above and must not be Nothing, since Trim is called on it
        ' without a check.
        If Not String.IsNullOrWhiteSpace(SyntheticAcc) Then
            ' Both outputs are handed to ExistRemByAnalytics before any turnover is read; the
            ' final subtraction works on whatever values they hold after this call.
            ExistRemByAnalytics(SyntheticAcc, intPartID, Analytic1, Analytic2, CurrCode, dRemCurr, dRemNCC)
            '----- Оборотка с даты карточки по дату ----------------------------------------------------------
            Using oCmdTurns As New SqlCommand()

                With oCmdTurns
                    .Connection = Me.myBOS.Connection()
                    .CommandTimeout = Me.myBOS.ReportQueryTimeout
                    .CommandType = CommandType.StoredProcedure

                    ' The procedure is chosen by which of Analytic1 and Analytic2 are non-blank;
                    ' each analytic is sent as NVarChar(12). A partner ID other than -1 is always
                    ' sent as @PartID.
                    If intPartID <> -1 Then
                        If String.IsNullOrWhiteSpace(Analytic1) AndAlso String.IsNullOrWhiteSpace(Analytic2) Then
                            .CommandText = "asp_getTurnUpToDateByPartnerForAccNetting"
                        ElseIf String.IsNullOrWhiteSpace(Analytic2) Then
                            .CommandText = "asp_getTurnUpToDateByPartnerAndAnalytic1ForAccNetting"
                            .Parameters.Add("@Analytic1", SqlDbType.NVarChar, 12).Value = Analytic1
                        ElseIf String.IsNullOrWhiteSpace(Analytic1) Then
                            .CommandText = "asp_getTurnUpToDateByPartnerAndAnalytic2ForAccNetting"
                            .Parameters.Add("@Analytic2", SqlDbType.NVarChar, 12).Value = Analytic2
                        Else
                            .CommandText = "asp_getTurnUpToDateByPartnerAndAnalyticsForAccNetting"
                            .Parameters.Add("@Analytic1", SqlDbType.NVarChar, 12).Value = Analytic1
                            .Parameters.Add("@Analytic2", SqlDbType.NVarChar, 12).Value = Analytic2
                        End If
                        .Parameters.Add("@PartID", SqlDbType.Int).Value = intPartID

                    Else
                        ' With intPartID = -1, only the case with both analytics blank uses the
                        ' account-level procedure; the other three cases call the same partner
                        ' procedures as above and pass -1 as @PartID.
                        If String.IsNullOrWhiteSpace(Analytic1) AndAlso String.IsNullOrWhiteSpace(Analytic2) Then
                            .CommandText = "asp_getTurnUpToDateByAccountForAccNetting"
                        ElseIf String.IsNullOrWhiteSpace(Analytic2) Then
                            .CommandText = "asp_getTurnUpToDateByPartnerAndAnalytic1ForAccNetting"
                            .Parameters.Add("@PartID", SqlDbType.Int).Value = intPartID
                            .Parameters.Add("@Analytic1", SqlDbType.NVarChar, 12).Value = Analytic1
                        ElseIf String.IsNullOrWhiteSpace(Analytic1) Then
                            .CommandText = "asp_getTurnUpToDateByPartnerAndAnalytic2ForAccNetting"
                            .Parameters.Add("@PartID", SqlDbType.Int).Value = intPartID
                            .Parameters.Add("@Analytic2", SqlDbType.NVarChar, 12).Value = Analytic2
                        Else
                            .CommandText = "asp_getTurnUpToDateByPartnerAndAnalyticsForAccNetting"
                            .Parameters.Add("@PartID", SqlDbType.Int).Value = intPartID
                            .Parameters.Add("@Analytic1", SqlDbType.NVarChar, 12).Value = Analytic1
                            .Parameters.Add("@Analytic2", SqlDbType.NVarChar, 12).Value = Analytic2
                        End If
                    End If
                    ' These three parameters go out with every procedure choice; with
                    ' CommandType.StoredProcedure SqlClient binds parameters by name, so the order
                    ' of the Add calls does not matter.
                    .Parameters.Add("@BaseISN", SqlDbType.UniqueIdentifier).Value = BaseISN
                    .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = SyntheticAcc
                    .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = dRemDate

                    ' Ordinals are resolved once before the loop; the result set must expose fCUR,
                    ' SUMM and CURSUMM or GetOrdinal throws IndexOutOfRangeException.
                    Using dr As SqlDataReader = .ExecuteReader()
                        Dim iCUR As Int32 = dr.GetOrdinal("fCUR")
                        Dim iValSum As Int32 = dr.GetOrdinal("SUMM")
                        Dim iSum As Int32 = dr.GetOrdinal("CURSUMM")

                        While dr.Read()
                            ' A blank CurrCode accepts every row; otherwise only rows whose
                            ' trimmed fCUR equals the trimmed CurrCode are summed.
                            If String.IsNullOrWhiteSpace(CurrCode) OrElse dr.GetString(iCUR).Trim() = CurrCode Then
                                dRem += dr.GetDecimal(iSum)
                                dRemValuta += dr.GetDecimal(iValSum)
                            End If
                        End While
                    End Using
                End With
            End Using

            '----- Суммы на дату планируемого счета-фактуры =
            '----- = Оборотка с даты карточки по дату счета-фактуры + Остаток на дату карточки
            dRemCurr -= dRem
            ' Example: if ExistRemByAnalytics leaves dRemCurr at 1000 and two matching rows carry
            ' CURSUMM 150 and 50, dRemCurr ends at 800; dRemNCC is reduced the same way by the
            ' SUMM column.
            dRemNCC -= dRemValuta
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Totals one partner's debit and credit turnover on one account between dBeginDate and
    ''' dEndDate. CURSUMM feeds the *Curr outputs and SUMM feeds the *NCC outputs. All four outputs
    ''' are reset first, so a result set with no matching rows returns zeros.
    ''' </summary>
    Public Sub GetTurnByPartner(ByVal SyntheticAcc As String, _
                                ByVal intPartID As Int32, _
                                ByVal CurrCode As String, _
                                ByVal dBeginDate As Date, _
                                ByVal dEndDate As Date, _
                                ByRef dDbTurnCurr As Decimal, _
                                ByRef dCrTurnCurr As Decimal, _
                                ByRef dDbTurnNCC As Decimal, _
                                ByRef dCrTurnNCC As Decimal)

        dDbTurnCurr = 0
        dCrTurnCurr = 0
        dDbTurnNCC = 0
        dCrTurnNCC = 0
        CurrCode = CurrCode.Trim()                 'CurrCode экстендер
        Dim iValSum, iSum, iCUR, iDBCR As Int32
        Using oCmdTurns As New SqlCommand()
            oCmdTurns.Connection = Me.myBOS.Connection()
            oCmdTurns.CommandTimeout = Me.myBOS.ReportQueryTimeout
            oCmdTurns.CommandType = CommandType.StoredProcedure
            ' asp_getTurnOverByPartner receives no currency parameter; the currency filter is
            ' applied to each row in the read loop below.
            oCmdTurns.CommandText = "asp_getTurnOverByPartner"
            With oCmdTurns
                .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = SyntheticAcc
                .Parameters.Add("@PartID", SqlDbType.Int).Value = intPartID
                .Parameters.Add("@DateBegin", SqlDbType.SmallDateTime).Value = dBeginDate
                .Parameters.Add("@DateEnd", SqlDbType.SmallDateTime).Value = dEndDate

                Using dr As SqlDataReader = .ExecuteReader()
                    With dr
                        iCUR = .GetOrdinal("fCUR")
                        iDBCR = .GetOrdinal("fDBCR")
                        iValSum = .GetOrdinal("SUMM")
                        iSum = .GetOrdinal("CURSUMM")

                        While .Read()
                            If String.IsNullOrWhiteSpace(CurrCode) OrElse .GetString(iCUR).Trim() = CurrCode Then
                                ' A true fDBCR marks a debit row and anything else goes to credit.
                                ' Example: rows (debit, 100), (credit, 40) and (debit, 10) give
                                ' dDbTurnCurr 110 and dCrTurnCurr 40.
                                If .GetBoolean(iDBCR) Then
                                    dDbTurnCurr += .GetDecimal(iSum)
                                    dDbTurnNCC += .GetDecimal(iValSum)
                                Else
                                    dCrTurnCurr += .GetDecimal(iSum)
                                    dCrTurnNCC += .GetDecimal(iValSum)
                                End If
                            End If
                        End While
                    End With
                End Using
            End With
        End Using
    End Sub

#Region "GetPartnerRemByDate"

    ''' <summary>
    ''' Builds a dated breakdown of a partner's balance on an account as of dRemDate. It returns an
    ''' empty list when GetRemByPartner reports both remainders as zero. Otherwise it forms a
    ''' turnover pool, removes the initial remainders from it, then uses per-date turnover from
    ''' asp_getTurnByPartnerGroupByDate to draw the pool down, adding an entry for each date whose
    ''' amount the pool cannot cover. SyntAccType "1" and "2" fix the side to debit or credit and
    ''' check the sign of the remainders; any other value picks the side from the remainders' sign.
    ''' </summary>
    Public Function GetPartnerRemByDate(ByVal SyntheticAcc As String, _
                                          ByVal intPartID As Int32, _
                                          ByVal Analytic1Code As String, _
                                          ByVal Analytic2Code As String, _
                                          ByVal CurrCode As String, _
                                          ByVal dRemDate As Date, _
                                          ByVal SyntAccType As String _
                                        ) As List(Of CommonServices.PartnerRemByDate)
        Dim result As New List(Of CommonServices.PartnerRemByDate)
        SyntheticAcc = SyntheticAcc.Trim()                'SyntheticAcc экстендер
        CurrCode = CurrCode.Trim()                 'CurrCode экстендер
        Dim dRemCurr As Decimal
        Dim dRemNCC As Decimal
        ' dRemCurr and dRemNCC decide only the early exit, the side chosen below and the sign
        ' checks; the amounts placed in the result come from the initial remainders and the
        ' turnovers.
        GetRemByPartner(SyntheticAcc, intPartID, CurrCode, dRemDate, dRemCurr, dRemNCC)
        If dRemCurr = 0 AndAlso dRemNCC = 0 Then

            Return result
        Else
            Dim dRem As Decimal
            Dim dRemValuta As Decimal
            ' начальные остатки
            GetInitRemOptionalAnalytics(SyntheticAcc, intPartID, Analytic1Code, Analytic2Code, CurrCode, _
                                                  dRemValuta, dRem, 0D, 0D, False)
            ' intDBCR is 1 for the debit side and 0 for the credit side. An explicit account type
            ' wins; otherwise the sign of dRemCurr decides, and dRemNCC is consulted only when
            ' dRemCurr is zero. Example: SyntAccType "", dRemCurr 0 and dRemNCC -5 give 0.
            Dim intDBCR As Short
            If SyntAccType = "1" Then
                intDBCR = CType(1, Short)
            ElseIf SyntAccType = "2" Then
                intDBCR = CType(0, Short)
            ElseIf dRemCurr > 0 Then
                intDBCR = CType(1, Short)
            ElseIf dRemCurr < 0 Then
                intDBCR = CType(0, Short)
            ElseIf dRemNCC > 0 Then
                intDBCR = CType(1, Short)
            Else
                intDBCR = CType(0, Short)
            End If
            ' GetTurnByPartner fills its outputs by position, so dCrTurnCurr and dCrTurnValuta
            ' receive its debit totals, and dDbTurnCurr and dDbTurnValuta its credit totals, over
            ' the range from CommonConstants.minOPDate to dRemDate.
            Dim dCrTurnValuta, dCrTurnCurr, dDbTurnValuta, dDbTurnCurr As Decimal
            ' Оборот с начала периода по дату начальных остатков
            GetTurnByPartner(SyntheticAcc, intPartID, CurrCode, CommonConstants.minOPDate, dRemDate, _
                             dCrTurnCurr, dDbTurnCurr, dCrTurnValuta, dDbTurnValuta)


            Dim iDATE, iValSum, iSum As Int32
            Dim objDate As DateTime
            Dim dr As SqlDataReader
            ' The reader is opened inside this command's Using block but is read after it ends;
            ' each branch below either closes it before throwing or disposes it through Using dr.
            Using oCmdTurns As New SqlCommand
                oCmdTurns.Connection = Me.myBOS.Connection()
                oCmdTurns.CommandTimeout = Me.myBOS.ReportQueryTimeout
                oCmdTurns.CommandType = CommandType.StoredProcedure
                oCmdTurns.CommandText = "asp_getTurnByPartnerGroupByDate"
                With oCmdTurns
                    .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = SyntheticAcc
                    .Parameters.Add("@PartID", SqlDbType.Int).Value = intPartID
                    ' @CurrCode is sent as NChar(3) even when it is blank, and @DBCR passes the
                    ' side chosen above as a bit.
                    .Parameters.Add("@CurrCode", SqlDbType.NChar, 3).Value = CurrCode
                    .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = dRemDate
                    .Parameters.Add("@DBCR", SqlDbType.Bit).Value = intDBCR
                    ' Statement
                    dr = .ExecuteReader()
                End With

                With dr
                    iDATE = .GetOrdinal("fDATE")
                    iValSum = .GetOrdinal("SUMM")
                    iSum = .GetOrdinal("CURSUMM")
                End With
            End Using
            ' проверка на неотрицательность остатков в начальный период
            Dim objPartnerRemByDate As PartnerRemByDate
            ' Opening step: the initial remainders are taken out of the pool for the chosen side.
            ' If the pool goes below zero, the shortfall becomes an entry dated
            ' CommonConstants.minOPDate and the pool is reset to zero. Example for an active
            ' account: pool 100 and dRem 130 leave -30, which gives RemDbCurr 30 and a pool of 0.
            If SyntAccType = "1" Then ' активный счет 
                ' An active account must not have a negative remainder; the reader is closed here
                ' because the throw bypasses the Using dr blocks further down.
                If dRemNCC < 0 OrElse dRemCurr < 0 Then
                    dr.Close()
                    Throw New QuataVik.Core.ASException("AccType = Active, but dRemNCC < 0 OrElse dRemCurr < 0 ")
                End If
                dDbTurnValuta -= dRemValuta
                dDbTurnCurr -= dRem
                If dDbTurnValuta < 0 OrElse dDbTurnCurr < 0 Then
                    objPartnerRemByDate = New PartnerRemByDate
                    With objPartnerRemByDate
                        ' Curr and NCC are handled separately: only a negative figure is stored
                        ' and zeroed, while the other keeps its pool and its field in the entry is
                        ' left unset.
                        If dDbTurnCurr < 0 Then
                            .RemDbCurr = Math.Abs(dDbTurnCurr)
                            dDbTurnCurr = 0
                        End If
                        If dDbTurnValuta < 0 Then
                            .RemDbNCC = Math.Abs(dDbTurnValuta)
                            dDbTurnValuta = 0
                        End If
                        .RemDate = CommonConstants.minOPDate
                    End With
                    result.Add(objPartnerRemByDate)

                End If
            ElseIf SyntAccType = "2" Then 'Пассивный счёт
                ' A passive account must not have a positive remainder; as in the active case, the
                ' reader is closed before throwing.
                If dRemNCC > 0 OrElse dRemCurr > 0 Then
                    dr.Close()
                    Throw New QuataVik.Core.ASException("AccType = Passive, but dRemNCC > 0 OrElse dRemCurr > 0 ")
                End If
                ' On the passive side the initial remainders are removed by magnitude, so their
                ' sign does not change the result.
                dCrTurnValuta -= Math.Abs(dRemValuta)
                dCrTurnCurr -= Math.Abs(dRem)
                If dCrTurnValuta < 0 OrElse dCrTurnCurr < 0 Then
                    objPartnerRemByDate = New PartnerRemByDate
                    With objPartnerRemByDate
                        If dCrTurnCurr < 0 Then
                            .RemCrCurr = Math.Abs(dCrTurnCurr)
                            dCrTurnCurr = 0
                        End If
                        If dCrTurnValuta < 0 Then
                            .RemCrNCC = Math.Abs(dCrTurnValuta)
                            dCrTurnValuta = 0
                        End If
                        .RemDate = CommonConstants.minOPDate
                    End With
                    result.Add(objPartnerRemByDate)

                End If

            ElseIf intDBCR = 1 Then 'Деб остаток
                ' With no explicit type and a debit side chosen by sign, this is the
                ' active-account step without the sign check.
                dDbTurnValuta -= dRemValuta
                dDbTurnCurr -= dRem
                If dDbTurnValuta < 0 OrElse dDbTurnCurr < 0 Then
                    objPartnerRemByDate = New PartnerRemByDate
                    With objPartnerRemByDate
                        If dDbTurnCurr < 0 Then
                            .RemDbCurr = Math.Abs(dDbTurnCurr)
                            dDbTurnCurr = 0
                        End If
                        If dDbTurnValuta < 0 Then
                            .RemDbNCC = Math.Abs(dDbTurnValuta)
                            dDbTurnValuta = 0
                        End If
                        .RemDate = CommonConstants.minOPDate
                    End With
                    result.Add(objPartnerRemByDate)

                End If

            Else 'Крд остаток


                ' For a credit side chosen by sign, the initial remainders are added to the pool
                ' instead of subtracted, so a negative remainder shrinks it and a positive one
                ' grows it.
                dCrTurnValuta += dRemValuta
                dCrTurnCurr += dRem
                If dCrTurnValuta < 0 OrElse dCrTurnCurr < 0 Then
                    objPartnerRemByDate = New PartnerRemByDate
                    With objPartnerRemByDate
                        If dCrTurnCurr < 0 Then
                            .RemCrCurr = Math.Abs(dCrTurnCurr)
                            dCrTurnCurr = 0
                        End If
                        If dCrTurnValuta < 0 Then
                            .RemCrNCC = Math.Abs(dCrTurnValuta)
                            dCrTurnValuta = 0
                        End If
                        .RemDate = CommonConstants.minOPDate
                    End With
                    result.Add(objPartnerRemByDate)

                End If

            End If


            ' Statement loop: each dated row is taken from the pool in the order the procedure
            ' returns rows. While the pool covers a row, nothing is added. Once the pool goes
            ' negative, the uncovered part is recorded at that row's date and the pool resets to
            ' zero, so each later positive row is recorded in full. Example: a pool of 100 and
            ' rows of 60 and 70 give one entry of 30 at the second date.
            If SyntAccType = "1" Then
                'Statement
                Using dr


                    While dr.Read()

                        dDbTurnValuta -= dr.GetDecimal(iValSum)
                        dDbTurnCurr -= dr.GetDecimal(iSum)
                        objDate = dr.GetDateTime(iDATE)
                        If dDbTurnValuta < 0 OrElse dDbTurnCurr < 0 Then
                            objPartnerRemByDate = New PartnerRemByDate
                            With objPartnerRemByDate
                                If dDbTurnCurr < 0 Then
                                    .RemDbCurr = Math.Abs(dDbTurnCurr)
                                    dDbTurnCurr = 0
                                End If
                                If dDbTurnValuta < 0 Then
                                    .RemDbNCC = Math.Abs(dDbTurnValuta)
                                    dDbTurnValuta = 0
                                End If
                                .RemDate = objDate
                            End With
                            result.Add(objPartnerRemByDate)
                        End If

                    End While
                End Using
                ' If NCC turnover is still left after all rows and at least one entry exists, the
                ' last entry's RemDbNCC is replaced by that leftover; the Curr pool has no such
                ' step.
                If dDbTurnValuta > 0 AndAlso result.Count > 0 Then
                    result(result.Count - 1).RemDbNCC = dDbTurnValuta

                End If


            ElseIf SyntAccType = "2" Then
                'Statement
                Using dr


                    ' Same drawdown for a passive account, applied to the credit pools and writing
                    ' RemCrCurr and RemCrNCC.
                    While dr.Read()

                        dCrTurnValuta -= dr.GetDecimal(iValSum)
                        dCrTurnCurr -= dr.GetDecimal(iSum)
                        objDate = dr.GetDateTime(iDATE)
                        If dCrTurnValuta < 0 OrElse dCrTurnCurr < 0 Then
                            objPartnerRemByDate = New PartnerRemByDate
                            With objPartnerRemByDate
                                If dCrTurnCurr < 0 Then
                                    .RemCrCurr = Math.Abs(dCrTurnCurr)
                                    dCrTurnCurr = 0
                                End If
                                If dCrTurnValuta < 0 Then
                                    .RemCrNCC = Math.Abs(dCrTurnValuta)
                                    dCrTurnValuta = 0
                                End If
                                .RemDate = objDate

                            End With
                            result.Add(objPartnerRemByDate)

                        End If

                    End While
                End Using
                ' Any credit NCC turnover left over replaces RemCrNCC of the last entry, as in the
                ' active branch.
                If dCrTurnValuta > 0 AndAlso result.Count > 0 Then
                    result(result.Count - 1).RemCrNCC = dCrTurnValuta

                End If

            ElseIf intDBCR = 1 Then
                'Statement
                Using dr

                    ' Debit-side loop for an account with no explicit type; the logic matches the
                    ' active branch.
                    While dr.Read()

                        dDbTurnValuta -= dr.GetDecimal(iValSum)
                        dDbTurnCurr -= dr.GetDecimal(iSum)
                        objDate = dr.GetDateTime(iDATE)
                        If dDbTurnValuta < 0 OrElse dDbTurnCurr < 0 Then
                            objPartnerRemByDate = New PartnerRemByDate
                            With objPartnerRemByDate
                                If dDbTurnCurr < 0 Then
                                    .RemDbCurr = Math.Abs(dDbTurnCurr)
                                    dDbTurnCurr = 0
                                End If
                                If dDbTurnValuta < 0 Then
                                    .RemDbNCC = Math.Abs(dDbTurnValuta)
                                    dDbTurnValuta = 0
                                End If
                                .RemDate = objDate
                            End With
                            result.Add(objPartnerRemByDate)
                        End If

                    End While
                End Using
                If dDbTurnValuta > 0 AndAlso result.Count > 0 Then
                    result(result.Count - 1).RemDbNCC = dDbTurnValuta

                End If

            Else
                'Statement
                Using dr

                    ' Credit-side loop for an account with no explicit type; the logic matches the
                    ' passive branch.
                    While dr.Read()

                        dCrTurnValuta -= dr.GetDecimal(iValSum)
                        dCrTurnCurr -= dr.GetDecimal(iSum)
                        objDate = dr.GetDateTime(iDATE)
                        If dCrTurnValuta < 0 OrElse dCrTurnCurr < 0 Then
                            objPartnerRemByDate = New PartnerRemByDate
                            With objPartnerRemByDate
                                If dCrTurnCurr < 0 Then
                                    .RemCrCurr = Math.Abs(dCrTurnCurr)
                                    dCrTurnCurr = 0
                                End If
                                If dCrTurnValuta < 0 Then
                                    .RemCrNCC = Math.Abs(dCrTurnValuta)
                                    dCrTurnValuta = 0
                                End If
                                .RemDate = objDate

                            End With
                            result.Add(objPartnerRemByDate)

                        End If

                    End While
                End Using
                If dCrTurnValuta > 0 AndAlso result.Count > 0 Then
                    result(result.Count - 1).RemCrNCC = dCrTurnValuta

                End If
            End If

            ' The list holds at most one entry dated minOPDate, followed by dated entries in the
            ' order the reader returned them.
            Return result

        End If

    End Function

#End Region


    ''' <summary>
    ''' Создание набора данных Остатки (по корр. счетам - на начало периода, за период, на конец)
    ''' </summary>
    Friend Function CreateRSForPartRem(ByVal [date] As Date, _
                                         ByVal syntheticAcc As String, ByVal partnerCode As String, ByVal currCode As String, _
                                         ByVal partnerGroup As String, ByVal reportCurrType As String, _
                                         ByVal syntAccBalanceType As String, ByVal showNullRows As Boolean) As SqlClient.SqlCommand

        ' The command is created on the shared connection and returned without being executed;
        ' parameters and text are filled in below.
        Dim cmd As SqlClient.SqlCommand = myBOS.Connection.CreateCommand

        With cmd
            .CommandTimeout = myBOS.ReportQueryTimeout

            ' проверяем наличие переданных значений и формируем условие запроса
            Dim partGroupPartID As Int32 = -1 ' -1 - Не учитываем параметр, 0 - пустое значение в Справочнике (запрос ничего не вернет)

            ' A TOP (0) query with the same column names as the real result. It is returned when a
            ' requested partner, account or group is not found, so the caller gets an empty set of
            ' the expected shape.
            Dim noRecordCmdTxt As String = " SELECT TOP (0) -1 AS fPARTID, '' AS fPARTCODE, '' AS fPARTCAPTION, '' AS fACC " & _
                "              , '' AS fCUR, 0 AS fOFFBALANCE, '' AS fACCTYPE, 0 AS fREM, 0 AS fCURREM "

            ' partGroupPartID stays -1 when no partner code is given; a code that the partner
            ' cache does not know yields the empty query.
            If Not String.IsNullOrWhiteSpace(partnerCode) Then
                Dim partner As Directories.PartnersCacheRow = myBOS.Cache.Partners.GetPartnerByCode(partnerCode, False)
                If partner Is Nothing Then
                    .CommandText = noRecordCmdTxt
                    Return cmd
                Else
                    partGroupPartID = partner.PartID
                End If

            End If

            ' A given account code that is not in the cache yields the empty query; otherwise its
            ' Leaf flag decides below between an exact match and a path match.
            Dim synthAcc As Directories.AccountsCacheRow = Nothing
            If Not String.IsNullOrWhiteSpace(syntheticAcc) Then
                synthAcc = myBOS.Cache.Accounts.GetAccountByCode(syntheticAcc, True)
                If synthAcc Is Nothing Then
                    .CommandText = noRecordCmdTxt
                    Return cmd
                End If
            End If

            Dim pgroup As Directories.PartnerGroupRow = Nothing
            ' The partner group is looked up only when no partner code was given, so a partner
            ' code takes precedence over the group.
            If partGroupPartID = -1 AndAlso Not String.IsNullOrWhiteSpace(partnerGroup) Then
                pgroup = myBOS.Cache.PartnerGroup.GetPartnerGroupByCode(partnerGroup)
                If pgroup Is Nothing Then
                    .CommandText = noRecordCmdTxt
                    Return cmd
                End If
            End If

            ' Report currency type "1" makes every row carry @ReportCurrCode as fCUR and drops
            ' currency from both groupings, so all currencies of a partner and account merge into
            ' one row; a Nothing currCode is sent as an empty string.
            If reportCurrType = "1" Then
                .Parameters.Add("@ReportCurrCode", SqlDbType.NVarChar).Value = If(currCode, String.Empty)
            End If

            ' формируем запрос
            Dim cmdText As New StringBuilder(2000)

            ' собираем таблицу обороты за период
            cmdText.AppendLine("WITH TURN AS (").Append("      SELECT E.fPARTID, E.fACC").AppendLine( _
                If(reportCurrType = "1", ", @ReportCurrCode AS fCUR", ", E.fCUR")).AppendLine( _
                "       , Sum(CASE fDBCR WHEN 0 Then -fSUMM    ELSE    fSUMM END) AS fSUMM").AppendLine( _
                "       , Sum(CASE fDBCR WHEN 0 Then -fCURSUMM ELSE fCURSUMM END) AS fCURSUMM").AppendLine( _
                "  FROM CHARTOFACC AS COA WITH(#Lock#)").AppendLine( _
                "  INNER JOIN ENTRIES AS E WITH(#Lock#)").AppendLine( _
                "          ON (COA.fIDENT = 1 AND E.fACC = COA.fACC)").AppendLine( _
                "  WHERE E.fDATE > @Date")

            ' TURN sums entries dated strictly after @Date: fDBCR 0 counts as negative and any
            ' other value as positive, and only chart rows with fIDENT = 1 are joined. These
            ' conditions narrow TURN to one partner.
            If partGroupPartID <> -1 Then
                cmdText.AppendLine("    AND E.fPARTID = @PartId")
                .Parameters.Add("@PartId", SqlDbType.Int).Value = partGroupPartID
            End If

            If synthAcc IsNot Nothing Then
                If synthAcc.Leaf Then
                    cmdText.AppendLine("AND E.fACC = @Account")
                    .Parameters.Add("@Account", SqlDbType.NVarChar, 12).Value = syntheticAcc
                Else
                    cmdText.AppendLine("AND COA.fPATH LIKE @AccPath")
                    ' Appending "!%" matches paths that begin with this account's path followed by
                    ' "!", so descendant accounts match but the account itself does not.
                    .Parameters.Add("@AccPath", SqlDbType.NVarChar, 106).Value = synthAcc.Path.Trim + "!%"
                End If

            End If

            ' @CurrCode is added only once, here, and is reused by the REST currency filter, which
            ' is appended under the same condition.
            If Not String.IsNullOrWhiteSpace(currCode) Then
                cmdText.AppendLine("    AND E.fCUR = @CurrCode")
                .Parameters.Add("@CurrCode", SqlDbType.NChar, 3).Value = currCode
            End If
            cmdText.Append("       GROUP BY E.fPARTID, E.fACC").AppendLine( _
                           If(reportCurrType = "1", "", ", E.fCUR")).AppendLine( _
                  "), REST AS (").Append("      SELECT R.fPARTID, R.fACC").AppendLine( _
                If(reportCurrType = "1", ", @ReportCurrCode AS fCUR", ", R.fCUR")).AppendLine( _
                "       , PART.fPARTCODE, PART.fCAPTION AS fPARTCAPTION").AppendLine( _
                "       , COA.fOFFBALANCE, COA.fTYPE AS fACCTYPE").AppendLine( _
                "       , Sum(fREM) AS fREM").AppendLine( _
                "       , Sum(fCURREM) AS fCURREM").AppendLine( _
                "  FROM ACCREST AS R WITH(#Lock#)").AppendLine( _
                "  INNER JOIN CHARTOFACC AS COA WITH(#Lock#)").AppendLine( _
                "          ON (COA.fIDENT = 1 AND R.fACC = COA.fACC)").AppendLine( _
                "  INNER JOIN PARTNERS AS PART WITH(#Lock#)").AppendLine( _
                "          ON R.fPARTID = PART.fPARTID")

            ' REST sums ACCREST remainders per partner, account and currency together with partner
            ' and chart details. When no single partner is requested, rows with partner -1 are
            ' excluded.
            If partGroupPartID <> -1 Then
                cmdText.AppendLine("WHERE R.fPARTID = @PartId")

            ElseIf pgroup IsNot Nothing Then
                ' A group matches its own code or any group whose path lies under its path,
                ' following the same "!%" path convention.
                cmdText.AppendLine("INNER JOIN PARTTYPE AS GR WITH(#Lock#)").AppendLine( _
                    "       ON PART.fTYPE = GR.fCODE").AppendLine( _
                    "WHERE R.fPARTID <> -1 AND (GR.fCODE = @PartGroup OR GR.fPATH LIKE @Path)")
                .Parameters.Add("@PartGroup", SqlDbType.NChar, 5).Value = partnerGroup
                .Parameters.Add("@Path", SqlDbType.NVarChar, 50).Value = pgroup.Path.Trim + "!%"

            Else
                cmdText.AppendLine("WHERE R.fPARTID <> -1")
            End If
            If Not String.IsNullOrWhiteSpace(currCode) Then
                cmdText.AppendLine("    AND R.fCUR = @CurrCode")
            End If

            ' "1" keeps accounts with fOFFBALANCE = 0, "2" keeps those with fOFFBALANCE = 1, and
            ' any other value keeps both.
            Select Case syntAccBalanceType
                Case "1"
                    cmdText.AppendLine("AND COA.fOFFBALANCE = 0")
                Case "2"
                    cmdText.AppendLine("AND COA.fOFFBALANCE = 1")
            End Select

            ' This reuses the @Account or @AccPath parameter added for TURN, so both parts filter
            ' the same accounts.
            If synthAcc IsNot Nothing Then
                If synthAcc.Leaf Then
                    cmdText.AppendLine("AND R.fACC = @Account")
                Else
                    cmdText.AppendLine("AND COA.fPATH LIKE @AccPath")
                End If

            End If

            ' The final select subtracts later turnover from the stored remainders; the LEFT JOIN
            ' with IsNull keeps rows that have no later entries. Example: fREM 500 with later
            ' debits of 200 and credits of 50 gives a TURN of 150 and a result of 350.
            cmdText.Append("       GROUP BY R.fPARTID, R.fACC").AppendLine( _
                           If(reportCurrType = "1", "", ", R.fCUR")).AppendLine( _
                "         , PART.fPARTCODE, PART.fCAPTION").AppendLine( _
                "         , COA.fOFFBALANCE, COA.fTYPE").AppendLine( _
                ")").AppendLine("SELECT REST.fPARTID, REST.fPARTCODE, REST.fPARTCAPTION").AppendLine( _
                "     , REST.fACC, REST.fCUR, REST.fOFFBALANCE, REST.fACCTYPE").AppendLine( _
                "     , REST.fREM - IsNull(TURN.fSUMM, 0) AS fREM").AppendLine( _
                "     , REST.fCURREM - IsNull(TURN.fCURSUMM, 0) AS fCURREM").AppendLine( _
                "FROM REST").AppendLine( _
                "LEFT OUTER JOIN TURN").AppendLine( _
                "             ON (REST.fPARTID = TURN.fPARTID AND REST.fACC = TURN.fACC AND REST.fCUR = TURN.fCUR)")
            ' Unless showNullRows is set, rows where both adjusted remainders are zero are left
            ' out.
            If showNullRows = False Then
                cmdText.AppendLine("WHERE (REST.fREM - IsNull(TURN.fSUMM, 0)) <> 0 OR (REST.fCURREM - IsNull(TURN.fCURSUMM, 0)) <> 0")
            End If
            cmdText.AppendLine("ORDER BY fPARTCODE, fACC, fCUR")
            ' @Date is added last; named binding makes its position irrelevant, and it serves the
            ' TURN date filter.
            .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = [date]
            ' The #Lock# tokens stay in the text as written and are not a valid table hint, so
            ' they must be replaced before the command runs.
            .CommandText = cmdText.ToString()
        End With

        Return cmd
    End Function

End Class
