Imports System.Data.SqlClient
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.Engines
Partial Public Class CommonServices
    Inherits QuataVik.Core.CommonServicesBase
    Public Function GetParties(ByVal Storage As String, _
                               ByVal MTCode As String, _
                               ByVal ExpMethod As String, _
                               ByVal DocDate As Date) As List(Of MTEngine.PartyRow)
        Dim ReturnList As New List(Of MTEngine.PartyRow)
        Dim myMaterial As Material = Nothing
        ' The material code is resolved to an ID, and the Material object is returned through the
        ' ByRef argument; an unknown code leaves myMaterial as Nothing, and an empty list is
        ' returned without querying.
        Dim MTID As Integer = BusinessObjects.modDocs.GetMaterialIDFromMaterialCode(myBOS, MTCode, myMaterial)
        If myMaterial Is Nothing Then Return ReturnList
        Using con As New SqlCommand
            With con
                .Connection = myBOS.Connection
                .CommandTimeout = myBOS.ReportQueryTimeout
                ' Each movement is signed by fDBCR: 0 subtracts and any other value adds. For
                ' example, an incoming 10 (fDBCR 1) and an outgoing 4 (fDBCR 0) give QTY 6, and
                ' the cost sums are netted the same way.
                .CommandText = " SELECT P.fDATE AS INCOMEDATE, P.fCOSTVAT, IsNull(D.fORDERNUM, 0) AS fORDERNUM " & _
                                                       ", HI.fPARTYBASE, HI.fPARTYROW, HI.fACC " & _
                                                       ", SUM(HI.fQTY         * (CASE HI.fDBCR WHEN 0 then -1 ELSE 1 END)) AS QTY " & _
                                                       ", SUM(HI.fCOSTSUMM    * (CASE HI.fDBCR WHEN 0 then -1 ELSE 1 END)) AS SUMM "
                ' The LEFT JOIN keeps parties that have no DOCUMENTS row, and IsNull turns their
                ' number and type into '' and 0. Grouping includes fACC, so one party held on two
                ' accounts yields two rows. HAVING drops parties whose net quantity is zero or
                ' negative, and HI.fDATE <= @Date includes movements dated on the document date
                ' itself.
                .CommandText += ", IsNull(D.fDOCNUM, '') AS fDOCNUM, IsNull(D.fDOCTYPE, 0) AS fDOCTYPE " & _
                " FROM MTHI AS HI WITH(#Lock#) " & _
                "        INNER JOIN PARTIES AS P WITH(#Lock#) " & _
                "                ON (HI.fPARTYBASE = P.fPARTYBASE AND HI.fPARTYROW = P.fPARTYROW) " & _
                "   LEFT OUTER JOIN DOCUMENTS AS D WITH(#Lock#) " & _
                "                ON (D.fISN = P.fPARTYBASE) " & _
                " WHERE HI.fSTORAGE = @Storage AND HI.fMTID = @MTID AND HI.fDATE <= @Date " & _
                " GROUP BY P.fDATE, P.fCOSTVAT, HI.fPARTYBASE, HI.fPARTYROW, HI.fACC, D.fORDERNUM " & _
                "        , D.fDOCNUM, D.fDOCTYPE " & _
                " HAVING SUM(HI.fQTY * (CASE HI.fDBCR WHEN 0 then -1 ELSE 1 END)) > 0 "
                ' Every #Lock# placeholder becomes the READUNCOMMITTED table hint, so this listing
                ' reads without waiting on locks and may see uncommitted movements.
                .CommandText = Replace(.CommandText, "#Lock#", "READUNCOMMITTED")
                .Parameters.Add("@Storage", SqlDbType.NChar, 3).Value = Storage
                .Parameters.Add("@MTID", SqlDbType.Int).Value = MTID
                .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = DocDate
                Using rd As SqlDataReader = .ExecuteReader
                    ' Column ordinals are looked up once, before the loop, instead of on every
                    ' row.
                    Dim BaseOrd As Integer, RowOrd As Integer, QtyOrd As Integer, SummOrd As Integer, VATOrd As Integer
                    Dim OrderNumOrd As Integer, AccOrd As Integer, DateOrd As Integer, NumOrd As Integer, TypeOrd As Integer
                    With rd
                        BaseOrd = .GetOrdinal("fPARTYBASE")
                        RowOrd = .GetOrdinal("fPARTYROW")
                        QtyOrd = .GetOrdinal("QTY")
                        SummOrd = .GetOrdinal("SUMM")
                        VATOrd = .GetOrdinal("fCOSTVAT")
                        OrderNumOrd = .GetOrdinal("fORDERNUM")
                        AccOrd = .GetOrdinal("fACC")
                        DateOrd = .GetOrdinal("INCOMEDATE")
                        NumOrd = .GetOrdinal("fDOCNUM")
                        TypeOrd = .GetOrdinal("fDOCTYPE")
                        Dim NewRow As MTEngine.PartyRow
                        Do While .Read
                            NewRow = New MTEngine.PartyRow
                            NewRow.MTID = MTID
                            NewRow.IncomeDate = .GetDateTime(DateOrd)
                            NewRow.Base = .GetGuid(BaseOrd)
                            NewRow.Row = .GetInt32(RowOrd)
                            NewRow.Qty = .GetDecimal(QtyOrd)
                            NewRow.Summa = .GetDecimal(SummOrd)
                            ' HAVING guarantees Qty > 0, so this division cannot be by zero. For
                            ' example, Summa 100.00 and Qty 3 give Cost 33.3333.
                            NewRow.Cost = (NewRow.Summa / NewRow.Qty).RoundAs(4)
                            NewRow.OrderNum = .GetInt32(OrderNumOrd)
                            ' The type column is read as a byte and cast to DocumentType; parties
                            ' without a document arrive here with type 0 and number ''.
                            NewRow.Comment = GetPartyDocDescription(CType(.GetByte(TypeOrd), DocumentType), .GetString(NumOrd))
                            NewRow.SyntAcc = .GetString(AccOrd)
                            ReturnList.Add(NewRow)
                        Loop
                    End With
                End Using
            End With
        End Using

        ' Sorting is skipped for zero or one row, since the order cannot change.
        If ReturnList.Count > 1 Then
            Dim SortedList As New List(Of MTEngine.PartyRow)
            ' Codes "2" and "4" put the newest income date first. Code "5" orders by account, then
            ' order number. Any other value, including an empty string, falls to oldest income
            ' date first. Ties are broken by order number and then by row, except under "5", which
            ' has no row tie-break.
            Select Case ExpMethod
                Case "2", "4"
                    SortedList.AddRange(ReturnList.OrderByDescending(Function(ListRow) ListRow.IncomeDate) _
                                         .ThenBy(Function(ListRow) ListRow.OrderNum) _
                                         .ThenBy(Function(ListRow) ListRow.Row))
                Case "5"
                    SortedList.AddRange(ReturnList.OrderBy(Function(ListRow) ListRow.SyntAcc) _
                                         .ThenBy(Function(ListRow) ListRow.OrderNum))
                Case Else
                    SortedList.AddRange(ReturnList.OrderBy(Function(ListRow) ListRow.IncomeDate) _
                                         .ThenBy(Function(ListRow) ListRow.OrderNum) _
                                         .ThenBy(Function(ListRow) ListRow.Row))
            End Select
            ' The sorted copy replaces the unsorted list that is returned.
            ReturnList = SortedList
        End If
        Return ReturnList
    End Function
    ''' <summary>
    ''' The caller must already have set Base, Row and SyntAcc on the row. If no group matches, or
    ''' the net quantity is not positive, the row is left unchanged. Unlike GetParties, this query
    ''' carries no lock hints.
    ''' </summary>
    Public Sub RefreshPartyData(ByVal SpecificationRow As MTEngine.PartyRow, ByVal Storage As String)
        Using con As New SqlCommand
            With con
                .Connection = myBOS.Connection
                .CommandTimeout = myBOS.ReportQueryTimeout
                .CommandText = " SELECT P.fDATE AS INCOMEDATE, IsNull(D.fORDERNUM, 0) AS fORDERNUM " & _
                         ", SUM(HI.fQTY         * (CASE HI.fDBCR WHEN 0 then -1 ELSE 1 END)) AS QTY " & _
                         ", SUM(HI.fCOSTSUMM    * (CASE HI.fDBCR WHEN 0 then -1 ELSE 1 END)) AS COSTSUMM " & _
                         ", SUM(HI.fCOSTVATSUMM * (CASE HI.fDBCR WHEN 0 then -1 ELSE 1 END)) AS COSTVATSUMM " & _
                         ", IsNull(D.fDOCNUM, '') AS fDOCNUM, IsNull(D.fDOCTYPE, 0) AS fDOCTYPE, HI.fMTID " & _
                         " FROM MTHI AS HI " & _
                         "        INNER JOIN PARTIES AS P " & _
                         "                ON (HI.fPARTYBASE = P.fPARTYBASE AND HI.fPARTYROW = P.fPARTYROW) " & _
                         "   LEFT OUTER JOIN DOCUMENTS AS D " & _
                         "                ON (D.fISN = P.fPARTYBASE) " & _
                         " WHERE P.fPARTYBASE = @PartyBase AND P.fPARTYROW = @PartyRow " & _
                         "   AND HI.fACC = @Acc AND HI.fSTORAGE = @Storage " & _
                         " GROUP BY P.fDATE, HI.fPARTYBASE, HI.fPARTYROW, HI.fACC, D.fORDERNUM " & _
                         "        , D.fDOCNUM, D.fDOCTYPE, HI.fMTID " & _
                         " HAVING SUM(HI.fQTY * (CASE HI.fDBCR WHEN 0 then -1 ELSE 1 END)) > 0 "
                .Parameters.Add("@PartyBase", SqlDbType.UniqueIdentifier).Value = SpecificationRow.Base
                .Parameters.Add("@PartyRow", SqlDbType.Int).Value = SpecificationRow.Row
                .Parameters.Add("@Storage", SqlDbType.NChar, 3).Value = Storage
                ' The account filter means only the balance held on this row's account is
                ' refreshed, not the party's total across accounts.
                .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = SpecificationRow.SyntAcc
                Using rd As SqlDataReader = .ExecuteReader
                    Dim MTIDOrd As Integer, QtyOrd As Integer, SummOrd As Integer, VATOrd As Integer, OrderNumOrd As Integer, DateOrd As Integer, NumOrd As Integer, TypeOrd As Integer
                    With rd
                        MTIDOrd = .GetOrdinal("fMTID")
                        QtyOrd = .GetOrdinal("QTY")
                        SummOrd = .GetOrdinal("COSTSUMM")
                        VATOrd = .GetOrdinal("COSTVATSUMM")
                        OrderNumOrd = .GetOrdinal("fORDERNUM")
                        DateOrd = .GetOrdinal("INCOMEDATE")
                        NumOrd = .GetOrdinal("fDOCNUM")
                        TypeOrd = .GetOrdinal("fDOCTYPE")
                        ' Only the first result row is read.
                        If .Read Then
                            SpecificationRow.MTID = .GetInt32(MTIDOrd)
                            SpecificationRow.IncomeDate = .GetDateTime(DateOrd)
                            SpecificationRow.Qty = .GetDecimal(QtyOrd)
                            SpecificationRow.Summa = .GetDecimal(SummOrd)
                            SpecificationRow.Cost = (SpecificationRow.Summa / SpecificationRow.Qty).RoundAs(4)
                            ' ExpQty is not read from the database, so it must be set before the
                            ' call. For example, Cost 33.3333 and ExpQty 2 give 66.6666, which
                            ' rounds to ExpSumma 66.67.
                            SpecificationRow.ExpSumma = (SpecificationRow.Cost * SpecificationRow.ExpQty).RoundAs(2)
                            SpecificationRow.VATSumm = .GetDecimal(VATOrd)
                            ' The expense VAT is prorated from the unrounded VAT per unit rather
                            ' than from a rounded value. For example, VATSumm 20, Qty 3 and ExpQty
                            ' 2 give 13.333…, which rounds to 13.33.
                            SpecificationRow.ExpVATSumm = (SpecificationRow.VATSumm / SpecificationRow.Qty * SpecificationRow.ExpQty).RoundAs(2)
                            SpecificationRow.OrderNum = .GetInt32(OrderNumOrd)
                            SpecificationRow.Comment = GetPartyDocDescription(CType(.GetByte(TypeOrd), DocumentType), .GetString(NumOrd))
                        End If
                    End With
                End Using
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Works like RefreshPartyData but against QWHI/QWPARTIES, filtered by department and employee
    ''' instead of account and storage. No VAT columns are selected, so VATSumm and ExpVATSumm keep
    ''' whatever values the row already had.
    ''' </summary>
    Public Sub RefreshQWPartyData(ByVal SpecificationRow As MTEngine.PartyRow, ByVal Department As String, ByVal EmplID As Integer)
        Using con As New SqlCommand
            With con
                .Connection = myBOS.Connection
                .CommandTimeout = myBOS.ReportQueryTimeout
                .CommandText = " SELECT P.fDATE AS INCOMEDATE, IsNull(D.fORDERNUM, 0) AS fORDERNUM " & _
                         ", SUM(HI.fQTY         * (CASE HI.fDBCR WHEN 0 then -1 ELSE 1 END)) AS QTY " & _
                         ", SUM(HI.fCOSTSUMM    * (CASE HI.fDBCR WHEN 0 then -1 ELSE 1 END)) AS SUMM " & _
                         ", IsNull(D.fDOCNUM, '') AS fDOCNUM, IsNull(D.fDOCTYPE, 0) AS fDOCTYPE, HI.fMTID " & _
                         " FROM QWHI AS HI " & _
                         "        INNER JOIN QWPARTIES AS P " & _
                         "                ON (HI.fPARTYBASE = P.fPARTYBASE AND HI.fPARTYROW = P.fPARTYROW) " & _
                         "   LEFT OUTER JOIN DOCUMENTS AS D " & _
                         "                ON (D.fISN = P.fPARTYBASE) " & _
                         " WHERE P.fPARTYBASE = @PartyBase AND P.fPARTYROW = @PartyRow " & _
                         "   AND HI.fFADEPARTMENT = @Dep AND HI.fEMPLID = @EmplID " & _
                         " GROUP BY P.fDATE, HI.fPARTYBASE, HI.fPARTYROW, D.fORDERNUM " & _
                         "        , D.fDOCNUM, D.fDOCTYPE, HI.fMTID " & _
                         " HAVING SUM(HI.fQTY * (CASE HI.fDBCR WHEN 0 then -1 ELSE 1 END)) > 0 "
                .Parameters.Add("@PartyBase", SqlDbType.UniqueIdentifier).Value = SpecificationRow.Base
                .Parameters.Add("@PartyRow", SqlDbType.Int).Value = SpecificationRow.Row
                .Parameters.Add("@Dep", SqlDbType.NChar, 3).Value = Department
                .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID
                Using rd As SqlDataReader = .ExecuteReader
                    Dim MTIDOrd As Integer, QtyOrd As Integer, SummOrd As Integer
                    Dim OrderNumOrd As Integer, DateOrd As Integer, NumOrd As Integer, TypeOrd As Integer
                    With rd
                        MTIDOrd = .GetOrdinal("fMTID")
                        QtyOrd = .GetOrdinal("QTY")
                        SummOrd = .GetOrdinal("SUMM")
                        OrderNumOrd = .GetOrdinal("fORDERNUM")
                        DateOrd = .GetOrdinal("INCOMEDATE")
                        NumOrd = .GetOrdinal("fDOCNUM")
                        TypeOrd = .GetOrdinal("fDOCTYPE")
                        ' As in RefreshPartyData, a party with no positive balance for this
                        ' department and employee leaves the row untouched.
                        If .Read Then
                            SpecificationRow.MTID = .GetInt32(MTIDOrd)
                            SpecificationRow.IncomeDate = .GetDateTime(DateOrd)
                            SpecificationRow.Qty = .GetDecimal(QtyOrd)
                            SpecificationRow.Summa = .GetDecimal(SummOrd)
                            ' Qty is positive because of HAVING, so the cost division is safe.
                            ' ExpSumma again depends on the caller's ExpQty: Cost 12.5 and ExpQty
                            ' 4 give 50.00.
                            SpecificationRow.Cost = (SpecificationRow.Summa / SpecificationRow.Qty).RoundAs(4)
                            SpecificationRow.ExpSumma = (SpecificationRow.Cost * SpecificationRow.ExpQty).RoundAs(2)
                            SpecificationRow.OrderNum = .GetInt32(OrderNumOrd)
                            SpecificationRow.Comment = GetPartyDocDescription(CType(.GetByte(TypeOrd), DocumentType), .GetString(NumOrd))
                        End If
                    End With
                End Using
            End With
        End Using
    End Sub
End Class
