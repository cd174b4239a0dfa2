' Builds a fixed-asset depreciation report from operations on assets bought since the configured
' new-calculation date, with one row per asset group or, in detail mode, one row per inventory
' number. The provider first builds a SQL command that filters inventory numbers by group. It then
' reads each result row and merges consecutive rows of the same group or inventory number into one
' report row, sorted by operation type. After all rows are read, it adds each group's initial
' value and quantity for the start year, prorates disposals of earlier-year assets, and computes
' depreciation and closing value. The merging depends on the command's ORDER BY and on the
' last-seen keys being reset while the command is built.
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.DirectoriesInner
Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports System.Data.OleDb
Imports System.Collections

Namespace Reports
''' <summary>
''' Rows are FANewDepCalcRow. The Details flag given at construction fixes both the query shape and
''' how result rows are merged.
''' </summary>
Public Class FANewDepCalcReportDataProvider
    Inherits UpdatableDataProviderBase(Of FANewDepCalcRow, BusinessObjectsServer)
#Region "Properties"
    Private fInvNumIDOrdinal As Integer
    Private fInvNumCodeOrdinal As Integer
    Private fFAGroupOrdinal As Integer
    Private fFAOpOrdinal As Integer
    Private fCaptionOrdinal As Integer
    Private fDepPercentOrdinal As Integer
    Private fInitValueOrdinal As Integer
    Private fFAOpFinSumOrdinal As Integer
    Private fFAOpTaxSumOrdinal As Integer
    Private fFAOpQtyOrdinal As Integer
    Private fFAPurYearOrdinal As Integer
    Private fFAPurFinSumOrdinal As Integer
    Private fFAPurTaxSumOrdinal As Integer
    Private fFAGroupDepSummOrdinal As Integer
    Private fEndVAlueOrdinal As Integer
    ''' <summary>
    ''' The year of StartDate separates disposals of assets bought in that year from those bought in
    ''' other years. StartDate and EndDate also bound the operation dates, inclusive.
    ''' </summary>
    Public Property StartDate As Date
    Public Property EndDate As Date
    ''' <summary>
    ''' Comma-separated list of group codes. A blank value means every inventory number whose group
    ''' is non-empty.
    ''' </summary>
    Public Property FAGroup As String
    Public Property Calc As String = ""
    ''' <summary>
    ''' Group and inventory number of the previously read row. ProcessDataReaderRow compares against
    ''' them to decide whether to start a new report row.
    ''' </summary>
    Private tmpFAGroup As String
    Private tmpInvNumID As Integer
    Private mFACalculations As QuataVik.Accountant.BusinessObjects.DirectoriesInner.FACalculationsDataProvider
    Private mFAIniValues As QuataVik.Accountant.BusinessObjects.Directories.FAInitValuesDataProvider
#End Region
#Region "Constructor"
    Private mDetails As Boolean
    ''' <summary>
    ''' With Details True, each inventory number gets its own row and each operation counts as
    ''' quantity 1. With False, rows are grouped and the SQL counts the operations.
    ''' </summary>
    Friend Sub New(ByVal BOS As BusinessObjectsServer, Details As Boolean)
        MyBase.New(BOS)
        Me.LockMode = LockReplacmentMode.ReadUnCommitted
        Me.mDetails = Details
        mFACalculations = BOS.Data.GetFACalculationsDataProviderInnerDir()
        mFACalculations.Execute()
        mFAIniValues = BOS.Data.GetFAInitValuesDataProvider()
        mFAIniValues.Execute()
    End Sub
#End Region

#Region "MakeUpdatedSQLCommand"
    Protected Overrides Function MakeSQLCommand() As SqlClient.SqlCommand
        Return InnerMakeUpdatedSQLCommand()
    End Function
    Protected Overrides Function MakeUpdatedSQLCommand(ByVal Key As Object) As SqlClient.SqlCommand
        Return InnerMakeUpdatedSQLCommand(Key)
    End Function
    ''' <summary>
    ''' One builder serves both the full load and a keyed refresh. The key only adds a single-group
    ''' condition on top of the list filter.
    ''' </summary>
    Private Function InnerMakeUpdatedSQLCommand(Optional ByVal Key As Object = Nothing) As SqlClient.SqlCommand
        Dim strCommandText As String = ""
        Dim strWhere As String = ""
        Dim strMainSelect As String = " SELECT fINVNUMID, fINVNUMCODE, fGROUP "

        ' Resetting here means the first row read always starts a new report row, because no group
        ' is "" after the filter and no inventory id is -1.
        tmpFAGroup = ""
        tmpInvNumID = -1

        ' FAGroup must not be Nothing, because Trim is called on it.
        FAGroup = FAGroup.Trim()

        Dim cmd As New SqlClient.SqlCommand
            Dim faGroups As String
            ' For example, "01, 02" adds @FAGroupList0 = "01" and @FAGroupList1 = "02". The
            ' trailing comma is cut off, giving WHERE fGROUP IN( @FAGroupList0, @FAGroupList1).
            ' Blank entries are skipped without using up an index.
            If Not String.IsNullOrWhiteSpace(FAGroup) Then
                faGroups = ""
                Dim groupIndex As Integer = 0
                For Each fg As String In Split(FAGroup.Trim(), ",")
                    If Not String.IsNullOrWhiteSpace(fg) Then
                        faGroups = faGroups & " @FAGroupList" & groupIndex & ","
                        cmd.Parameters.Add("@FAGroupList" & groupIndex, SqlDbType.NVarChar).Value = fg.Trim()
                        groupIndex += 1
                    End If
                Next
                ' If every entry was blank (for example ","), no list filter is added and strWhere
                ' stays empty.
                If Not String.IsNullOrWhiteSpace(faGroups) Then
                    strWhere = strWhere & " WHERE fGROUP IN(" & Left(faGroups, Len(faGroups) - 1) & ") "
                End If
            Else
                strWhere = " WHERE fGROUP <> '' "
            End If

            If Key IsNot Nothing Then
                ' WHERE is used here only when the list produced no filter. Otherwise the key's
                ' group is ANDed with the list or with the non-empty condition.
                strWhere = strWhere & If(strWhere = "", " WHERE ", " AND ") & "fGROUP = @FAGroup "
                Dim pdKey As FANewDepCalcRow.FANewDepCalcRowKey = Key
                cmd.Parameters.Add("@FAGroup", SqlDbType.NChar, 2).Value = pdKey.FAGroup
            End If

            strCommandText = " WITH FA AS (" & strMainSelect

            ' Calc "1" takes the financial basis and any other value the tax basis, as in
            ' ProcessDataReaderRow. Either way the FA CTE is emitted, and the final select joins it.
            If Calc = "1" Then
                strCommandText = strCommandText & ", '1' AS Calc " & " FROM FAINVNUM " & strWhere & "), "
            Else
                strCommandText = strCommandText & ", '2' AS Calc " & " FROM FAINVNUM " & strWhere & "), "
            End If

            ' F holds purchase operations dated on or after FANewDepCalcDate, with their balance
            ' sums. The final select inner-joins F, so only assets bought since that date appear,
            ' and PURYEAR is taken from this purchase date.
            strCommandText = strCommandText & " F AS (SELECT fINVNUMID, O.fDATE AS PURDATE             , L.fFINBALSUM AS PURFINSUM, L.fTAXBALSUM  AS PURTAXSUM  FROM FAOPERATIONS AS O JOIN FACALCLIST AS L ON L.fOPID = O.fOPID  WHERE O.fDATE >=  @NewDepCalcDate AND O.fOP = 'PUR') "
            cmd.Parameters.Add("@NewDepCalcDate", SqlDbType.SmallDateTime).Value = BOS.Params().FANewDepCalcDate

            cmd.Connection = BOS.Connection
            cmd.CommandText = strCommandText

            If mDetails Then
                ' Detail rows are ordered by inventory number first, so all operations of one
                ' asset arrive consecutively for merging.
                cmd.CommandText = cmd.CommandText & " SELECT O.fOP, FA.fGROUP AS fFAGROUP, year(F.PURDATE) AS PURYEAR, FA.fINVNUMCODE        , F.fINVNUMID, F.PURFINSUM AS PURFINSUM, F.PURTAXSUM AS PURTAXSUM        , fFINBALSUM AS FINBALSUMM, fTAXBALSUM AS TAXBALSUM  FROM FAOPERATIONS AS O JOIN  FACALCLIST AS L ON  L.fOPID=O.fOPID  JOIN F ON L.fINVNUMID = F.fINVNUMID JOIN FA ON FA.fINVNUMID = L.fINVNUMID  WHERE O.fDATE between @StartDate AND @EndDate    AND O.fOP <>'AMT' AND O.fOP <>'PIO'  ORDER BY F.fINVNUMID, O.fOP, year(F.PURDATE) "
            Else
                ' Rows are grouped by operation, group and purchase year, and Qty counts the
                ' operations. Ordering by group first keeps all rows of a group consecutive, so
                ' ProcessDataReaderRow folds them into one report row.
                cmd.CommandText = cmd.CommandText & " SELECT O.fOP, FA.fGROUP AS fFAGROUP, year(F.PURDATE) AS PURYEAR        , SUM(F.PURFINSUM) AS PURFINSUM, SUM(F.PURTAXSUM) AS PURTAXSUM        , count(O.fOPID) AS Qty, SUM(fFINBALSUM) AS FINBALSUMM, SUM(fTAXBALSUM) AS TAXBALSUM  FROM FAOPERATIONS AS O JOIN  FACALCLIST AS L ON  L.fOPID=O.fOPID  JOIN F ON L.fINVNUMID = F.fINVNUMID JOIN FA ON FA.fINVNUMID = L.fINVNUMID  WHERE O.fDATE between @StartDate AND @EndDate    AND O.fOP <>'AMT' AND O.fOP <>'PIO'  GROUP BY O.fOP, FA.fGROUP, year(F.PURDATE)  ORDER BY FA.fGROUP, O.fOP, year(F.PURDATE) "
            End If

            ' Both bounds are inclusive through BETWEEN and are sent as SmallDateTime.
            cmd.Parameters.Add("@StartDate", SqlDbType.SmallDateTime).Value = StartDate
            cmd.Parameters.Add("@EndDate", SqlDbType.SmallDateTime).Value = EndDate

            Return cmd
    End Function
#End Region

#Region "FillRows"
    ''' <summary>
    ''' Only the columns of the chosen query shape are looked up. The detail select has no Qty, and
    ''' the grouped select has no fINVNUMID or fINVNUMCODE.
    ''' </summary>
    Protected Overrides Sub BeforeFillRows(ByVal reader As System.Data.SqlClient.SqlDataReader)
        With reader
            If mDetails Then
                fInvNumIDOrdinal = .GetOrdinal("fINVNUMID")
                fInvNumCodeOrdinal = .GetOrdinal("fINVNUMCODE")
            Else
                fFAOpQtyOrdinal = .GetOrdinal("Qty")
            End If
            fFAOpOrdinal = .GetOrdinal("fOP")
            fFAGroupOrdinal = .GetOrdinal("fFAGROUP")
            fFAOpFinSumOrdinal = .GetOrdinal("FINBALSUMM")
            fFAOpTaxSumOrdinal = .GetOrdinal("TAXBALSUM")
            fFAPurYearOrdinal = .GetOrdinal("PURYEAR")
            fFAPurFinSumOrdinal = .GetOrdinal("PURFINSUM")
            fFAPurTaxSumOrdinal = .GetOrdinal("PURTAXSUM")
        End With
    End Sub

    ''' <summary>
    ''' Reads one result row into a temporary FAOpDataRow. It then either starts a new report row or
    ''' adds into the last one, depending on whether the group (summary) or inventory id (detail)
    ''' changed since the previous row.
    ''' </summary>
    Protected Overrides Sub ProcessDataReaderRow(ByVal reader As System.Data.SqlClient.SqlDataReader)
        Dim dpSTR As New FAOpDataRow()
        Dim DP As New FANewDepCalcRow()
        Dim NewRow As Boolean = False
        With dpSTR
            If mDetails Then
                .InvNumID = reader.GetInt32(fInvNumIDOrdinal)
                .InvNumCode = reader.GetString(fInvNumCodeOrdinal)
                .FAOpQty = 1
            Else
                .FAOpQty = reader.GetInt32(fFAOpQtyOrdinal)
            End If
            .FAOp = reader.GetString(fFAOpOrdinal)
            .FAGroup = reader.GetString(fFAGroupOrdinal)
            ' The Calc choice decides whether the financial or the tax columns feed the operation
            ' sum and the purchase sum.
            If Calc = "1" Then
                .FAOpBalSum = reader.GetDecimal(fFAOpFinSumOrdinal)
                .FAPurSum = reader.GetDecimal(fFAPurFinSumOrdinal)
            Else
                .FAOpBalSum = reader.GetDecimal(fFAOpTaxSumOrdinal)
                .FAPurSum = reader.GetDecimal(fFAPurTaxSumOrdinal)
            End If
            .FAPurYear = reader.GetInt32(fFAPurYearOrdinal)
        End With

        If Not mDetails Then
            ' Merging compares only against the immediately previous row. It is correct only
            ' because the SQL ordering keeps equal keys adjacent.
            If tmpFAGroup.Trim() <> dpSTR.FAGroup.Trim() Then
                NewRow = True
            End If
        Else
            If tmpInvNumID <> dpSTR.InvNumID Then
                NewRow = True
            End If
        End If

        If NewRow Then
            DP = New FANewDepCalcRow()
            DP.InvNum = dpSTR.InvNumCode

            With DP
                ' PUR adds to income, REC to receipts. PRT and OFF are split by purchase year. Any
                ' other operation code still creates or continues the row but adds nothing.
                Select Case dpSTR.FAOp
                    Case "PUR"
                        .FAGroupIncomeSumm = dpSTR.FAOpBalSum
                    Case "REC"
                        .FAGroupRecSumm = dpSTR.FAOpBalSum
                    Case "PRT"
                        ' A purchase year equal to the start year goes to PrtLIQSumm. Other years
                        ' go to the "1" fields together with quantity and original purchase sum,
                        ' which AfterFillRows uses for prorating.
                        If dpSTR.FAPurYear = Year(StartDate) Then
                            .FAGroupPrtLIQSumm = dpSTR.FAOpBalSum
                        Else
                            .FAGroupPrtLIQSumm1 = dpSTR.FAOpBalSum
                            .FAGroupPrtLIQQty = dpSTR.FAOpQty
                            .FAGroupPrtLIQInitSum = dpSTR.FAPurSum
                        End If
                    Case "OFF"
                        If dpSTR.FAPurYear = Year(StartDate) Then
                            .FAGroupOffSumm = dpSTR.FAOpBalSum
                        Else
                            .FAGroupOffSumm1 = dpSTR.FAOpBalSum
                            .FAGroupOffQty = dpSTR.FAOpQty
                            .FAGroupOffInitSum = dpSTR.FAPurSum
                        End If
                End Select

                .FAGroup = dpSTR.FAGroup
            End With
            Rows.Add(DP)
        Else
            ' Same key as the previous row, so the amounts are added to the last report row
            ' instead of creating a new one.
            With Rows(Rows.Count - 1)
                Select Case dpSTR.FAOp
                    Case "PUR"
                        .FAGroupIncomeSumm = .FAGroupIncomeSumm + dpSTR.FAOpBalSum
                    Case "REC"
                        .FAGroupRecSumm = .FAGroupRecSumm + dpSTR.FAOpBalSum
                    Case "PRT"
                        If dpSTR.FAPurYear = Year(StartDate) Then
                            .FAGroupPrtLIQSumm = .FAGroupPrtLIQSumm + dpSTR.FAOpBalSum
                        Else
                            .FAGroupPrtLIQSumm1 = .FAGroupPrtLIQSumm1 + dpSTR.FAOpBalSum
                            .FAGroupPrtLIQInitSum = .FAGroupPrtLIQInitSum + dpSTR.FAPurSum
                            .FAGroupPrtLIQQty = .FAGroupPrtLIQQty + dpSTR.FAOpQty
                        End If
                    Case "OFF"
                        If dpSTR.FAPurYear = Year(StartDate) Then
                            .FAGroupOffSumm = .FAGroupOffSumm + dpSTR.FAOpBalSum
                        Else
                            .FAGroupOffSumm1 = .FAGroupOffSumm1 + dpSTR.FAOpBalSum
                            .FAGroupOffQty = .FAGroupOffQty + dpSTR.FAOpQty
                            .FAGroupOffInitSum = .FAGroupOffInitSum + dpSTR.FAPurSum
                        End If
                End Select
            End With
        End If

        ' The key is remembered for the next call. Only the key that matters for the current mode
        ' is updated.
        If Not mDetails Then
            tmpFAGroup = dpSTR.FAGroup
        Else
            tmpInvNumID = dpSTR.InvNumID
        End If
    End Sub

    ''' <summary>
    ''' Completes every row with group data and computes depreciation, then in summary mode adds
    ''' groups that had no operations. It runs after all rows are read, because it relies on fully
    ''' accumulated sums.
    ''' </summary>
    Protected Overrides Sub AfterFillRows(ByVal callback As RowProcessedCallback)
        Dim FAGroupsR As FAGroupsRow
        Dim DP As FANewDepCalcRow
        Dim FAGroups As New Generic.Dictionary(Of String, Integer)
        Dim TotalFAInitValue As Decimal = 0
        Dim minSum As Decimal = BOS.Params().FAGroupMinSumm
        Dim Codes As New Generic.Dictionary(Of String, String)

        ' Initial asset quantity per group for the start date. Groups missing from the dictionary
        ' get NewFAQty 0.
        FAGroups = BOS.CS().GetFAGroupInitQtyByYear(StartDate)

        ' Each iteration only changes its own row and records the code, so the reverse order does
        ' not change the results.
        For i As Integer = Rows.Count - 1 To 0 Step -1
            DP = CType(Rows(i), FANewDepCalcRow)

            With DP
                If Not Codes.ContainsKey(.FAGroup) Then
                    Codes.Add(.FAGroup, .FAGroup)
                End If

                ' This is a group-level value. In detail mode, every inventory row of the same
                ' group receives the same InitValue.
                .InitValue = BOS.CS().GetFAGroupInitValueByYear(DP.FAGroup, Year(StartDate))

                If FAGroups.ContainsKey(DP.FAGroup) Then
                    .NewFAQty = FAGroups(DP.FAGroup)
                Else
                    .NewFAQty = 0
                End If

                ' The group's initial value is prorated by the share of disposed quantity and the
                ' ratio of disposed balance to purchase sum. For example, InitValue 10000,
                ' PrtLIQQty 2, NewFAQty 10, PrtLIQSumm1 300 and PrtLIQInitSum 600 give
                ' 10000*2/10*300/600 = 1000.00. A zero divisor yields 0.
                If .NewFAQty <> 0 AndAlso .FAGroupPrtLIQInitSum <> 0 Then
                    TotalFAInitValue = ((.InitValue * .FAGroupPrtLIQQty) / .NewFAQty * .FAGroupPrtLIQSumm1 / .FAGroupPrtLIQInitSum).RoundAs(2)
                Else
                    TotalFAInitValue = 0
                End If

                ' The accumulated balance sum is replaced by the prorated value, so the field no
                ' longer holds the raw operation sum.
                .FAGroupPrtLIQSumm1 = TotalFAInitValue

                If .NewFAQty <> 0 Then
                    ' Prorates by quantity alone and replaces the accumulated OffSumm1. For
                    ' example, InitValue 10000, OffQty 3 and NewFAQty 10 give 3000.00.
                    .FAGroupOffSumm1 = (.InitValue * .FAGroupOffQty / .NewFAQty).RoundAs(2)
                Else
                    .FAGroupOffSumm1 = 0
                End If

                FAGroupsR = BOS.Cache.FAGroups.GetFAGroupByCode(DP.FAGroup, True)
                .Caption = FAGroupsR.Caption
                .DepPercent = FAGroupsR.DepPercent

                ' Math.Abs makes disposals reduce the base whatever sign they were stored with.
                ' For example, 10000 + 2000 + 0 - 500 - 3000 - 0 - 1000 = 7500.
                Dim depBase As Decimal = .InitValue + .FAGroupIncomeSumm + .FAGroupRecSumm - Math.Abs(.FAGroupOffSumm) - Math.Abs(.FAGroupOffSumm1) - Math.Abs(.FAGroupPrtLIQSumm) - Math.Abs(TotalFAInitValue)
                ' At or below the minimum sum, the whole remainder is depreciated and the closing
                ' value is 0. For example, with minSum 500 and depBase 400, depreciation is 400. With
                ' depBase 7500 and 20 percent, depreciation is 1500.00 and the closing value is
                ' 6000.00.
                If depBase <= minSum Then
                    .FAGroupDepSumm = depBase
                Else
                    .FAGroupDepSumm = ((depBase * .DepPercent) / 100).RoundAs(2)
                End If

                .EndVAlue = depBase - .FAGroupDepSumm
            End With
        Next

        ' Only in summary mode, each cached group whose code produced no row gets one, built from
        ' its initial value alone.
        If Not mDetails Then
            For Each fg As FAGroupsRow In BOS.Cache.FAGroups.GetList()
                If Not Codes.ContainsKey(fg.Code) Then
                    DP = New FANewDepCalcRow()
                    With DP
                        .FAGroup = fg.Code
                        .InitValue = BOS.CS().GetFAGroupInitValueByYear(DP.FAGroup, Year(StartDate))

                        If FAGroups.ContainsKey(DP.FAGroup) Then
                            .NewFAQty = FAGroups(DP.FAGroup)
                        Else
                            .NewFAQty = 0
                        End If

                        FAGroupsR = BOS.Cache.FAGroups.GetFAGroupByCode(DP.FAGroup, True)
                        .Caption = FAGroupsR.Caption
                        .DepPercent = FAGroupsR.DepPercent

                        ' A fresh row has every operation sum at 0, so here depBase equals
                        ' InitValue before the same minimum-sum rule is applied.
                        Dim depBase As Decimal = .InitValue + .FAGroupIncomeSumm + .FAGroupRecSumm - Math.Abs(.FAGroupOffSumm) - Math.Abs(.FAGroupOffSumm1) - Math.Abs(.FAGroupPrtLIQSumm) - Math.Abs(.FAGroupPrtLIQSumm1)
                        If depBase <= minSum Then
                            .FAGroupDepSumm = depBase
                        Else
                            .FAGroupDepSumm = ((depBase * .DepPercent) / 100).RoundAs(2)
                        End If

                        .EndVAlue = depBase - .FAGroupDepSumm
                    End With
                    ' Groups with neither an initial value nor an initial quantity are left out.
                    If DP.InitValue <> 0 OrElse DP.NewFAQty <> 0 Then
                        Rows.Add(DP)
                    End If
                End If
            Next
        End If

    End Sub

#End Region
End Class

''' <summary>
''' One report line: a group's, or one inventory number's, operation sums, initial data,
''' depreciation and closing value. Only FAGroup identifies it for matching.
''' </summary>
Public Class FANewDepCalcRow
    Implements IMatchedUpdateKey

    ''' <summary>
    ''' Key passed to a keyed refresh. Its FAGroup is sent as a two-character NChar parameter.
    ''' </summary>
    Public Class FANewDepCalcRowKey
        Public Property FAGroup As String
    End Class

    ''' <summary>
    ''' The key is converted implicitly to FANewDepCalcRowKey. Rows match by exact string equality
    ''' of the group code.
    ''' </summary>
    Public Function Matched(ByVal key As Object) As Boolean Implements IMatchedUpdateKey.Matched
        Dim kd As FANewDepCalcRowKey = key
        Return kd.FAGroup = Me.FAGroup
    End Function

    ''' <summary>
    ''' Every sum starts at 0, so the additions in ProcessDataReaderRow and the formulas in
    ''' AfterFillRows begin from zero for operations that never occurred.
    ''' </summary>
    Public Sub New()
        Me.FAGroup = ""
        Me.Caption = ""
        Me.DepPercent = 0
        Me.NewFAQty = 0
        Me.InitValue = 0
        Me.FAGroupIncomeSumm = 0
        Me.FAGroupRecSumm = 0
        Me.FAGroupOffQty = 0
        Me.FAGroupOffSumm = 0
        Me.FAGroupOffSumm1 = 0
        Me.FAGroupOffInitSum = 0
        Me.FAGroupPrtLIQSumm = 0
        Me.FAGroupPrtLIQSumm1 = 0
        Me.FAGroupPrtLIQInitSum = 0
        Me.FAGroupPrtLIQQty = 0
        Me.FAGroupDepSumm = 0
        Me.EndVAlue = 0
    End Sub

    Public Property InvNum As String = ""
    Public Property FAGroup As String
    Public Property Caption As String
    Public Property DepPercent As Decimal
    ''' <summary>
    ''' Initial asset count of the group for the start date. It is the divisor for prorating
    ''' disposals of earlier-year assets.
    ''' </summary>
    Public Property NewFAQty As Decimal
    Public Property InitValue As Decimal
    Public Property FAGroupIncomeSumm As Decimal
    Public Property FAGroupRecSumm As Decimal
    Public Property FAGroupOffQty As Decimal
    Public Property FAGroupOffSumm As Decimal
    ''' <summary>
    ''' At first, the balance of OFF operations on assets bought in other years. AfterFillRows
    ''' overwrites it with InitValue * FAGroupOffQty / NewFAQty.
    ''' </summary>
    Public Property FAGroupOffSumm1 As Decimal
    Public Property FAGroupOffInitSum As Decimal
    Public Property FAGroupPrtLIQSumm As Decimal
    ''' <summary>
    ''' At first, the balance of PRT operations on assets bought in other years. AfterFillRows
    ''' replaces it with the prorated value built from this field, FAGroupPrtLIQQty and
    ''' FAGroupPrtLIQInitSum.
    ''' </summary>
    Public Property FAGroupPrtLIQSumm1 As Decimal
    Public Property FAGroupPrtLIQInitSum As Decimal
    Public Property FAGroupPrtLIQQty As Decimal
    ''' <summary>
    ''' Equals the whole depreciation base when that base is at or below the FAGroupMinSumm
    ''' parameter. Otherwise it is the base times DepPercent / 100, rounded to 2 places.
    ''' </summary>
    Public Property FAGroupDepSumm As Decimal
    Public Property EndVAlue As Decimal
End Class
End Namespace
