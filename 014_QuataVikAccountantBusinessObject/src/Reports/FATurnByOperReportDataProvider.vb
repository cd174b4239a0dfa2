' Builds a fixed-asset turnover report with one row per inventory number, giving cost and
' depreciation movements between StartDate and EndDate. MakeSQLCommand extends the base query from
' BOS.CS.MakeBaseSQL to pick each asset's accounts and drop assets with an 'OFF' operation dated
' before StartDate. BeforeFillRows caches column ordinals that ProcessDataReaderRow reads, and
' AfterFillRows then fills the amounts row by row. StartDate, EndDate, Calc, Type and InvNumID
' must be set before execution, because they feed both the SQL and the per-row service calls.
Option Strict On

Imports QuataVik.Core.MetaData
Imports QuataVik.Core.DataProviderHelper
Imports QuataVik.Core

Namespace Reports
    Public Class FATurnByOperReportDataProvider
        Inherits DataProviderBase(Of FATurnByOperReportDataProvider.DataRow, BusinessObjectsServer)

        ''' <summary>
        ''' One report row; the key passed to Matched is compared with InvNumID, and ReferenceValue
        ''' resolves sources through the asset's type row.
        ''' </summary>
        Public Class DataRow
            Inherits ExtendableRow
            Implements IMatchedUpdateKey

            Public Property Card As String = String.Empty
            Public Property InvNumID As Integer
            Public Property InvNumCode As String = String.Empty
            Public Property Caption As String = String.Empty
            Public Property Calc As String = String.Empty
            Public Property CalcCaption As String = String.Empty
            Public Property Type As String = String.Empty
            Public Property BalAcc As String = String.Empty
            Public Property DepAcc As String = String.Empty
            Public Property ExpAcc As String = String.Empty
            Public Property CostRemS As Decimal
            Public Property CostPUR_PIO As Decimal
            Public Property CostOFF As Decimal
            Public Property CostRVLDB As Decimal
            Public Property CostRVLCR As Decimal
            Public Property CostREC As Decimal
            Public Property CostPRT As Decimal
            Public Property CostRemE As Decimal
            Public Property DeprRemS As Decimal
            Public Property DeprPUR_PIO As Decimal
            Public Property DeprOFF As Decimal
            Public Property DeprRVLDB As Decimal
            Public Property DeprRVLCR As Decimal
            Public Property DeprAMT As Decimal
            Public Property DeprPRT As Decimal
            Public Property DeprRemE As Decimal
            ''' <summary>
            ''' Set in ProcessDataReaderRow from the type cache; while it is Nothing, ReferenceValue
            ''' returns Nothing for every source.
            ''' </summary>
            Public Property FATypeRow As Directories.FATypesCacheRow
            Sub New(ByVal schema As ExtendableRowSchema)
                MyBase.New(schema)
            End Sub

            Public Overrides Function ReferenceValue(ByVal Name As String, ByVal Source As String) As Object
                ' Only sources beginning with "FAType" are resolved; any other source yields
                ' Nothing.
                If Source.StartsWith("FAType") AndAlso FATypeRow IsNot Nothing Then
                    Return FATypeRow.GetReferenceValue(Source)
                Else
                    Return Nothing
                End If
            End Function

            Public Function Matched(ByVal key As Object) As Boolean Implements IMatchedUpdateKey.Matched
                ' DirectCast throws InvalidCastException unless the key is a boxed Integer.
                Return DirectCast(key, Integer) = InvNumID
            End Function
        End Class

        Property StartDate As Date
        Property EndDate As Date
        ''' <summary>
        ''' Calc, Type and InvNumID are passed unchanged to MakeBaseSQL; each row's own Calc is read
        ''' from the result instead.
        ''' </summary>
        Property Calc As String = ""
        Property Type As String = ""

        Public Property InvNumID As Integer

        ''' <summary>
        ''' Filled by BeforeFillRows so that ProcessDataReaderRow looks each column up once per
        ''' result rather than once per row.
        ''' </summary>
        Private fCardOrdinal As Integer
        Private fInvNumIDOrdinal As Integer
        Private fInvNumCodeOrdinal As Integer
        Private fCaptionOrdinal As Integer
        Private fCalcOrdinal As Integer
        Private fTypeOrdinal As Integer
        Private fBalAccOrdinal As Integer
        Private fDepAccOrdinal As Integer
        Private fExpAccOrdinal As Integer
        Private _faCalculations As QuataVik.Accountant.BusinessObjects.DirectoriesInner.FACalculationsDataProvider


        Friend Sub New(ByVal bos As BusinessObjectsServer)
            MyBase.New(bos)
            ' Loaded once here, so the captions assigned in ProcessDataReaderRow reflect
            ' calculation data as of construction.
            _faCalculations = bos.Data.GetFACalculationsDataProviderInnerDir()
            _faCalculations.Execute(Nothing)
            Schema = New ExtendableRowSchema(GetType(DataRow))
        End Sub

        Protected Overrides Function MakeSQLCommand() As System.Data.SqlClient.SqlCommand
            ' Refreshed before the query so that GetFATypeByCode in ProcessDataReaderRow sees
            ' current types.
            BOS.Cache.FATypes.ReloadIfNecessary()
            Dim sqlcmd As SqlClient.SqlCommand = BOS.CS.MakeBaseSQL(Calc, Type, InvNumID)
                With sqlcmd
                    ' The text starts with a comma and joins F, so the base command must end
                    ' inside a WITH list that defines F. OPIDS takes, per asset, the highest fOPID
                    ' among moves whose operation date is on or before EndDate; for example, with
                    ' moves in operations 5 and 9 where only 5 is dated by EndDate, the accounts
                    ' of operation 5 are used. O lists assets with an 'OFF' operation before
                    ' StartDate, and the LEFT JOIN with IS NULL removes them.
                    .CommandText &= " , OPIDS  AS (    SELECT MAX(fOPID) AS fOPID, fINVNUMID  " & vbCrLf &
                        "   FROM  FAMOVELIST  " & vbCrLf &
                        "   WHERE fOPID IN ( SELECT fOPID " & vbCrLf &
                        "                    FROM FAOPERATIONS " & vbCrLf &
                        "                    WHERE fDATE <= @EndDate " & vbCrLf &
                        "                   ) " & vbCrLf &
                        "   GROUP BY fINVNUMID " & vbCrLf &
                        " ), O AS ( " & vbCrLf &
                        "      SELECT C.fINVNUMID       FROM FACALCLIST AS C       INNER JOIN FAOPERATIONS AS O       ON C.fOPID = O.fOPID       WHERE O.fOP = 'OFF' AND O.fDATE < @StartDate  )  SELECT F.*, L.fBALACC,L.fDEPACC,L.fEXPACC " & vbCrLf &
                        " FROM OPIDS JOIN  FAMOVELIST AS L               ON  L.fINVNUMID=OPIDS.fINVNUMID AND L.fOPID=OPIDS.fOPID             JOIN  F               ON  F.fINVNUMID = OPIDS.fINVNUMID  LEFT OUTER JOIN  O               ON O.fINVNUMID = OPIDS.fINVNUMID  WHERE O.fINVNUMID IS NULL "
                    ' SmallDateTime keeps minute precision, so any seconds on the dates are
                    ' rounded.
                    .Parameters.Add("@StartDate", SqlDbType.SmallDateTime).Value = StartDate
                    .Parameters.Add("@EndDate", SqlDbType.SmallDateTime).Value = EndDate
                End With
                Return sqlcmd
        End Function

        Protected Overrides Sub BeforeFillRows(ByVal reader As SqlClient.SqlDataReader)
            With reader
                ' GetOrdinal throws if a column is absent; the unprefixed "Calc" column must
                ' therefore come from the base query.
                fCardOrdinal = .GetOrdinal("fCARD")
                fInvNumIDOrdinal = .GetOrdinal("fINVNUMID")
                fInvNumCodeOrdinal = .GetOrdinal("fINVNUMCODE")
                fCaptionOrdinal = .GetOrdinal("fCAPTION")
                fCalcOrdinal = .GetOrdinal("Calc")
                fTypeOrdinal = .GetOrdinal("fTYPE")
                fBalAccOrdinal = .GetOrdinal("fBALACC")
                fDepAccOrdinal = .GetOrdinal("fDEPACC")
                fExpAccOrdinal = .GetOrdinal("fEXPACC")
            End With
        End Sub

        Protected Overrides Sub ProcessDataReaderRow(ByVal reader As SqlClient.SqlDataReader)
            Dim row As New DataRow(Schema)
            With row
                ' GetString throws on DBNull, so every string column read here must be non-null in
                ' the result.
                .Card = reader.GetString(fCardOrdinal)
                .InvNumID = reader.GetInt32(fInvNumIDOrdinal)
                .InvNumCode = reader.GetString(fInvNumCodeOrdinal)
                .Caption = reader.GetString(fCaptionOrdinal)
                .Calc = reader.GetString(fCalcOrdinal)
                ' Resolves the caption from the calculations provider loaded in the constructor.
                .CalcCaption = _faCalculations.GetValueByKey(.Calc)
                .BalAcc = reader.GetString(fBalAccOrdinal)
                .DepAcc = reader.GetString(fDepAccOrdinal)
                .ExpAcc = reader.GetString(fExpAccOrdinal)
                .Type = reader.GetString(fTypeOrdinal)
                .FATypeRow = BOS.Cache.FATypes.GetFATypeByCode(.Type, False)
            End With
            AddRow(row)
        End Sub

        Protected Overrides Sub AfterFillRows(ByVal callback As QuataVik.Core.RowProcessedCallback)
            Dim TurnOver As CommonServices.FATurnByOper

            ' Walks backwards because Rows.Remove shrinks the list; going forward, removing row 2
            ' would shift row 3 into index 2 and skip it.
            For i As Integer = Rows.Count - 1 To 0 Step -1
                Dim row As DataRow = Rows(i)

                ' Rows whose first operation falls after EndDate are removed; the others get their
                ' amounts from one GetFATurnByOper call per row, using that row's own Calc.
                If (BOS.CS.GetFAFirstOPDate(row.InvNumID) <= EndDate) Then
                    TurnOver = New CommonServices.FATurnByOper
                    TurnOver = BOS.CS.GetFATurnByOper(row.InvNumID, StartDate, EndDate, row.Calc)

                    row.CostRemS = TurnOver.CostRemS
                    row.CostPUR_PIO = TurnOver.CostPUR_PIO
                    row.CostOFF = TurnOver.CostOFF
                    row.CostRVLDB = TurnOver.CostRVLDB
                    row.CostRVLCR = TurnOver.CostRVLCR
                    row.CostREC = TurnOver.CostREC
                    row.CostPRT = TurnOver.CostPRT
                    row.CostRemE = TurnOver.CostRemE

                    row.DeprRemS = TurnOver.DeprRemS
                    row.DeprPUR_PIO = TurnOver.DeprPUR_PIO
                    row.DeprOFF = TurnOver.DeprOFF
                    row.DeprRVLDB = TurnOver.DeprRVLDB
                    row.DeprRVLCR = TurnOver.DeprRVLCR
                    row.DeprAMT = TurnOver.DeprAmt
                    row.DeprPRT = TurnOver.DeprPRT
                    row.DeprRemE = TurnOver.DeprRemE
                Else

                    ' Removes by reference, which is safe here only because the loop runs from the
                    ' end.
                    Rows.Remove(row)
                End If
            Next
        End Sub
    End Class
End Namespace
