' Builds and runs SQL for material turnover and operations journal reports. CreateRSForMTTurnOvers
' runs a grouped query over MTHI and buckets the rows into lists keyed by material, storage,
' account and party. The two journal methods only build a SqlCommand over MTHI or QWHI and hand it
' back without running it. All three use myBOS for the connection, the report timeout and the
' material group cache. They also share one filter shape: joins are added first, then a WHERE
' clause, then optional AND conditions, then ORDER BY, and that order must be kept when adding a
' filter.
Imports System.Text
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.Reports
Imports QuataVik.Accountant.BusinessObjects.Directories

Partial Public Class CommonServices
    Inherits CommonServicesBase

#Region "Reports"
#Region "QuantitySumma"

    ''' <summary>
    ''' Runs the turnover query at once and returns its rows in lists keyed by material, storage,
    ''' account and party, so several operation and debit/credit rows for the same key end up in one
    ''' list.
    ''' </summary>
    Public Function CreateRSForMTTurnOvers(ByVal dBeginDate As DateTime, ByVal dEndDate As DateTime, ByVal Storage As String, ByVal MaterialGroup As String, ByVal intMTID As Integer, ByVal SyntheticAcc As String, ByVal ShowByDifferentParties As Boolean, ByVal ShowSaleSum As Boolean) As Dictionary(Of String, List(Of MTTurnOversDataProvider.DataRow))
        ' Built once and reused in both GROUP BY and ORDER BY, so it must list exactly the extra
        ' non-aggregated columns selected when ShowByDifferentParties is on.
        Dim strAdditionalGroupBy As String = ""
        If ShowByDifferentParties Then
            strAdditionalGroupBy &= ", MTHI.fCOSTSUMM, MTHI.fCOSTVATSUMM, P.fPARTYBASE, P.fPARTYROW , P.fDATE, P.fPARTID, D.fDOCNUM, D.fDOCTYPE, P.fCOST, P.fCOSTVAT "
        End If

        ' The command is disposed here, but its connection belongs to myBOS and is not closed by
        ' this method.
        Using MainCommand As New SqlClient.SqlCommand
            With MainCommand
                .Connection = myBOS.Connection
                .CommandTimeout = myBOS.ReportQueryTimeout

                .CommandText = " SELECT   MTHI.fMTID, M.fMTCODE , MTHI.fSTORAGE, MTHI.fACC, MTHI.fDBCR, MTHI.fOP "

                If ShowByDifferentParties Then
                    ' The document is left-joined, so IsNull turns a missing document into '' and
                    ' 0; the reader later calls GetString and GetByte on these columns, which
                    ' would fail on DBNull.
                    .CommandText += ", MTHI.fCOSTSUMM, MTHI.fCOSTVATSUMM, P.fPARTYBASE, P.fPARTYROW , P.fDATE, P.fPARTID, IsNull(D.fDOCNUM, '') AS fDOCNUM, P.fCOST, P.fCOSTVAT , IsNull(D.fDOCTYPE, 0) AS fDOCTYPE "
                End If

                ' The sale sums are selected only when ShowSaleSum is on, and their ordinals are
                ' read under the same flag; the two checks must stay in step.
                .CommandText += ", SUM(MTHI.fQTY     ) AS QTY , SUM(MTHI.fCOSTSUMM) AS COSTSUMM , SUM(MTHI.fCOSTVATSUMM) AS COSTVATSUMM " & _
                    If(ShowSaleSum, ", SUM(MTHI.fSUMM) AS SALESUMM, SUM(MTHI.fVATSUMM) AS SALEVATSUMM ", " ")

                .CommandText += " FROM MTHI " & _
                                "   INNER JOIN MATERIALS AS M " & _
                                "           ON (MTHI.fMTID = M.fMTID) "
                ' The inner join to PARTIES drops any history row with no matching party, so
                ' switching on party detail can shrink the totals.
                If ShowByDifferentParties Then
                    .CommandText += "        INNER JOIN PARTIES AS P " & _
                                    "                ON (MTHI.fPARTYBASE = P.fPARTYBASE " & _
                                    "               AND  MTHI.fPARTYROW = P.fPARTYROW)" & _
                                    "   LEFT OUTER JOIN DOCUMENTS AS D " & _
                                    "                ON (MTHI.fPARTYBASE = D.fISN) "
                End If

                ' The group join is added on the same condition as the group filter further down,
                ' so the GR alias exists exactly when that filter refers to it.
                If intMTID <= 0 AndAlso Not String.IsNullOrWhiteSpace(MaterialGroup) Then
                    .CommandText += "   INNER JOIN MATERGRP AS GR " & _
                                    "           ON (GR.fCODE = M.fGROUP) "
                End If

                ' BETWEEN includes both ends, and SmallDateTime keeps minutes only, so both dates
                ' are rounded before comparing.
                .CommandText += " WHERE MTHI.fDATE BETWEEN @DateBegin AND @DateEnd "

                .Parameters.Add("@DateBegin", SqlDbType.SmallDateTime).Value = dBeginDate
                .Parameters.Add("@DateEnd", SqlDbType.SmallDateTime).Value = dEndDate

                If intMTID > 0 Then
                    .CommandText += " AND MTHI.fMTID = @MTID "
                    .Parameters.Add("@MTID", SqlDbType.Int).Value = intMTID
                ElseIf Not String.IsNullOrWhiteSpace(MaterialGroup) Then
                    ' An unknown group code stops the report with an ASException naming the
                    ' trimmed code, instead of running with a filter that matches nothing.
                    Dim rowMTGroup As MTGroupRow = myBOS.Cache.MTGroup().GetMTGroupByCode(MaterialGroup, True)
                    If rowMTGroup Is Nothing Then
                        Throw New ASException(String.Format(Resources.Resources.MTGroupCodeNotExist, MaterialGroup.Trim))
                    End If

                    .CommandText += " AND (GR.fCODE = @MTGroup OR GR.fPATH LIKE @Path) "
                    .Parameters.Add("@MTGroup", SqlDbType.NChar, 5).Value = MaterialGroup
                    ' The group itself matches through @MTGroup and its descendants through the
                    ' path prefix; for example, a group path "01!03" gives the pattern "01!03!%".
                    .Parameters.Add("@Path", SqlDbType.NVarChar, 50).Value = rowMTGroup.Path.Trim & "!" & "%"
                End If

                If Not String.IsNullOrWhiteSpace(Storage) Then
                    .CommandText += " AND MTHI.fSTORAGE = @Storage "
                    .Parameters.Add("@Storage", SqlDbType.NChar, 3).Value = Storage
                End If

                If Not String.IsNullOrWhiteSpace(SyntheticAcc) Then
                    .CommandText += " AND MTHI.fACC = @Account "
                    .Parameters.Add("@Account", SqlDbType.NVarChar, 12).Value = SyntheticAcc
                End If

                .CommandText += " GROUP BY   MTHI.fMTID, M.fMTCODE , MTHI.fSTORAGE, MTHI.fACC, MTHI.fDBCR, MTHI.fOP " & strAdditionalGroupBy

                .CommandText += " ORDER BY   M.fMTCODE, MTHI.fSTORAGE " & strAdditionalGroupBy & ", MTHI.fACC "

                ' Column ordinals are looked up once before the loop and not per row.
                Using readerData As SqlClient.SqlDataReader = .ExecuteReader
                    With readerData
                        Dim colMTID As Integer = .GetOrdinal("fMTID")
                        Dim colStorage As Integer = .GetOrdinal("fSTORAGE")
                        Dim colAcc As Integer = .GetOrdinal("fACC")
                        Dim colDbCr As Integer = .GetOrdinal("fDBCR")
                        Dim colOp As Integer = .GetOrdinal("fOP")

                        Dim colQty As Integer = .GetOrdinal("QTY")
                        Dim colCostSumm As Integer = .GetOrdinal("COSTSUMM")
                        Dim colCostVatSumm As Integer = .GetOrdinal("COSTVATSUMM")

                        ' When ShowByDifferentParties is off, these ordinals stay 0 and are never
                        ' read, because every use is behind the same flag.
                        Dim colDate As Integer
                        Dim colPartID As Integer
                        Dim colDocNum As Integer
                        Dim colDocType As Integer
                        Dim colPartyBase As Integer
                        Dim colPartyRow As Integer
                        Dim colPartyCost As Integer
                        Dim colVATCost As Integer
                        If ShowByDifferentParties Then
                            colDate = .GetOrdinal("fDATE")
                            colPartID = .GetOrdinal("fPARTID")
                            colDocNum = .GetOrdinal("fDOCNUM")
                            colDocType = .GetOrdinal("fDOCTYPE")
                            colPartyBase = .GetOrdinal("fPARTYBASE")
                            colPartyRow = .GetOrdinal("fPARTYROW")
                            colPartyCost = .GetOrdinal("fCOST")
                            colVATCost = .GetOrdinal("fCOSTVAT")
                        End If

                        Dim colSaleSumm As Integer
                        Dim colSaleVATSumm As Integer
                        If ShowSaleSum Then
                            colSaleSumm = .GetOrdinal("SALESUMM")
                            colSaleVATSumm = .GetOrdinal("SALEVATSUMM")
                        End If
                        Dim docType As Byte

                        ' Assigning to the function name sets the return value; the dictionary is
                        ' filled as the reader advances.
                        CreateRSForMTTurnOvers = New Dictionary(Of String, List(Of MTTurnOversDataProvider.DataRow))
                        Dim prevList As New List(Of MTTurnOversDataProvider.DataRow)
                        Dim sourceName As String = ""
                        While .Read
                            Dim rowData As New MTTurnOversDataProvider.DataRow(Nothing)
                            With rowData
                                .MTID = readerData.GetInt32(colMTID)
                                .Storage = readerData.GetString(colStorage)
                                .MTAccCode = readerData.GetString(colAcc)
                                .DbCr = readerData.GetBoolean(colDbCr)
                                .Op = readerData.GetString(colOp)

                                If ShowByDifferentParties Then
                                    .IncomeDate = readerData.GetDateTime(colDate)
                                    .PartyPartID = readerData.GetInt32(colPartID)
                                    .DocNum = readerData.GetString(colDocNum)
                                    docType = readerData.GetByte(colDocType)
                                    ' A document type of 0, the IsNull fallback for rows with no
                                    ' document, shows as empty text instead of being decoded.
                                    .DocType = If(docType = 0, "", DecodeDocType(docType, False))

                                    .PartyBase = readerData.GetGuid(colPartyBase)
                                    .PartyRow = readerData.GetInt32(colPartyRow)
                                    .PartyCost = readerData.GetDecimal(colPartyCost)
                                    .PartyCostVAT = readerData.GetDecimal(colVATCost)
                                End If
                                ' The key joins material, trimmed storage, account, party base and
                                ' party row with "!"; for MTID 7, storage "01" and account "211"
                                ' it begins "7!01!211!". With party detail off, PartyBase and
                                ' PartyRow keep the values the DataRow constructor gives them, so
                                ' only material, storage and account tell keys apart.
                                sourceName = CStr(.MTID).Trim & "!" & .Storage.Trim & "!" & .MTAccCode.Trim & "!" & .PartyBase.ToString & "!" & .PartyRow & "!"
                                .TurnOverQuantity = readerData.GetDecimal(colQty)
                                .TurnOverSum = readerData.GetDecimal(colCostSumm)
                                .TurnOverSumVAT = readerData.GetDecimal(colCostVatSumm)
                                If ShowSaleSum Then
                                    .SaleSum = readerData.GetDecimal(colSaleSumm)
                                    .SaleSumVAT = readerData.GetDecimal(colSaleVATSumm)
                                End If
                            End With

                            ' TryGetValue overwrites prevList with the list already stored under
                            ' this key, so a matching row is appended to that list; otherwise a
                            ' fresh list is created and registered.
                            If CreateRSForMTTurnOvers.TryGetValue(sourceName, prevList) Then
                                prevList.Add(rowData)
                            Else
                                prevList = New List(Of MTTurnOversDataProvider.DataRow)
                                prevList.Add(rowData)
                                CreateRSForMTTurnOvers.Add(sourceName, prevList)
                            End If
                        End While
                    End With
                End Using
            End With
        End Using
    End Function

#End Region
#Region "Journal"

    ''' <summary>
    ''' Only builds the journal command over MTHI and returns it unexecuted, so the caller runs and
    ''' disposes it. Table hints are written as the literal token #Lock#, which this method leaves
    ''' in place.
    ''' </summary>
    Friend Function CreateRSForMTOperationsJournal(ByVal dBeginDate As Date?, ByVal dEndDate As Date?, ByVal storage As String, ByVal materialGroup As String, ByVal intMTID As Integer, ByVal syntheticAcc As String, ByVal intPartnerID As Integer, ByVal operationTypes As String,
                                                    ByVal currCode As String, ByVal showParties As Boolean, ByVal showCurrencies As Boolean, ByVal showSalePrice As Boolean, ByVal showVATSumma As Boolean,
                                                    ByVal key As Object, Optional ByVal onlyForTAccount As Boolean = False, Optional ByVal partyBase As Guid = Nothing, Optional ByVal partyRow As Integer = -1,
                                                    Optional ByVal showAdditionalCols As Boolean = False) As SqlClient.SqlCommand
        Dim objRes As New SqlClient.SqlCommand
        With objRes
            .Connection = myBOS.Connection
            .CommandTimeout = myBOS.ReportQueryTimeout

            .CommandText = "SELECT   H.fDATE, H.fDOCNUM, H.fBASE , H.fPARTIDCOROBJECT, H.fOTHERCOROBJECT, H.fANALYTIC1, H.fANALYTIC2 " & _
                            ", H.fMTID, H.fCUR, H.fCOMMENT , H.fSTORAGE, H.fACC, H.fDBCR, H.fOP " & _
                            ", H.fQTY, H.fCOSTSUMM "

            ' fVATSUMM is added only when VAT and sale price are both requested; VAT alone adds
            ' just the cost VAT column.
            If showVATSumma Then
                .CommandText &= ", H.fCOSTVATSUMM "
                If showSalePrice Then
                    .CommandText &= ", H.fVATSUMM"
                End If
            End If

            ' Currencies with sale price adds fCURCOSTSUMM, fSUMM and fCURSUMM; currencies alone
            ' adds fCURCOSTSUMM; sale price alone adds fSUMM only.
            If showCurrencies Then
                .CommandText &= ", H.fCURCOSTSUMM "
                If showSalePrice Then
                    .CommandText &= ", H.fSUMM, H.fCURSUMM "
                End If
            Else
                If showSalePrice Then .CommandText &= ", H.fSUMM "
            End If

            ' Document and partner columns are wrapped in IsNull because their tables are
            ' left-joined below and may have no matching row.
            If showParties Then .CommandText &= _
                                    ", P.fDATE AS INCOMEDATE, P.fPARTID, IsNull(D.fDOCNUM,'') AS PARTYDOCNUM " & _
                                    ", IsNull(D.fDOCTYPE, 0) AS fDOCTYPE, IsNull(PPART.fPARTCODE, '') AS PARTYPARTCODE " & _
                                    ", IsNull(PPART.fCAPTION, '') AS PARTYPARTCAPTION, P.fCOST, P.fCOSTVAT "
            If showAdditionalCols Then .CommandText &= ", M.fBARCODE, M.fVAT AS MVAT, M.fFULLCAPTION, M.fCPACODE "
            .CommandText &= ", M.fMTCODE, M.fCAPTION, M.fUNIT " & _
                            ", M.fGROUP, M.fDESCR, M.fEXPMETHOD, IsNull(M.fBODY, '') AS EXTBODY " & _
                          ", IsNull(PART.fPARTCODE, '') AS fPARTCODE " & _
                          ", IsNull(PART.fCAPTION , '') AS fPARTCAPTION " & _
    " FROM MTHI AS H WITH(#Lock#) "

            ' The inner join to PARTIES drops history rows with no party when showParties is on,
            ' just as in the turnover query.
            If showParties Then .CommandText &= _
                "        INNER JOIN PARTIES AS P WITH(#Lock#) " & _
                "                ON (H.fPARTYBASE = P.fPARTYBASE " & _
                "               AND  H.fPARTYROW = P.fPARTYROW)" & _
                "   LEFT OUTER JOIN PARTNERS AS PPART WITH(#Lock#) " & _
                "                ON (P.fPARTID = PPART.fPARTID)" & _
                "   LEFT OUTER JOIN DOCUMENTS AS D WITH(#Lock#) " & _
                "                ON (H.fPARTYBASE = D.fISN) "

            .CommandText &= "        INNER JOIN MATERIALS AS M WITH(#Lock#) " & _
                            "                ON (H.fMTID = M.fMTID)" & _
                            "   LEFT OUTER JOIN PARTNERS AS PART WITH(#Lock#) " & _
                            "                ON (H.fPARTIDCOROBJECT = PART.fPARTID) "

            ' The GR alias is joined under the same condition that later adds the group filter.
            If intMTID <= 0 AndAlso Not String.IsNullOrWhiteSpace(materialGroup) Then .CommandText &= _
                    "   INNER JOIN MATERGRP AS GR WITH(#Lock#) " & _
                    "           ON (GR.fCODE = M.fGROUP) "

            ' The date range applies only when both dates are given; otherwise "WHERE 1 = 1" lets
            ' every later condition start with AND.
            If dBeginDate.HasValue AndAlso dEndDate.HasValue Then
                .CommandText &= " WHERE H.fDATE BETWEEN @DateBegin AND @DateEnd "
                .Parameters.Add("@DateBegin", SqlDbType.SmallDateTime).Value = dBeginDate.Value
                .Parameters.Add("@DateEnd", SqlDbType.SmallDateTime).Value = dEndDate.Value
            Else
                .CommandText &= " WHERE 1 = 1 "
            End If

            If key IsNot Nothing Then
                .CommandText &= " AND H.fBASE = @Base "
                ' The key is cast straight to Guid, so a non-Guid key throws here.
                .Parameters.Add("@Base", SqlDbType.UniqueIdentifier).Value = CType(key, Guid)
            End If

            If intMTID > 0 Then
                .CommandText &= " AND H.fMTID = @MTID "
                .Parameters.Add("@MTID", SqlDbType.Int).Value = intMTID
            ElseIf Not String.IsNullOrWhiteSpace(materialGroup) Then
                Dim rowMTGroup As MTGroupRow = myBOS.Cache.MTGroup().GetMTGroupByCode(materialGroup, True)
                If rowMTGroup Is Nothing Then
                    Throw New ASException(String.Format(Resources.Resources.MTGroupCodeNotExist, materialGroup.Trim))
                End If

                .CommandText &= " AND (GR.fCODE = @MTGroup OR GR.fPATH LIKE @Path) "
                .Parameters.Add("@MTGroup", SqlDbType.NChar, 5).Value = materialGroup
                .Parameters.Add("@Path", SqlDbType.NVarChar, 50).Value = rowMTGroup.Path.Trim & "!" & "%"
            End If

            If Not String.IsNullOrWhiteSpace(storage) Then
                .CommandText &= " AND H.fSTORAGE = @Storage "
                .Parameters.Add("@Storage", SqlDbType.NChar, 3).Value = storage
            End If

            If Not String.IsNullOrWhiteSpace(syntheticAcc) Then
                .CommandText &= " AND H.fACC = @Account "
                .Parameters.Add("@Account", SqlDbType.NVarChar, 12).Value = syntheticAcc
            End If

            ' With a partner, operation types are checked one by one against seven allowed letters
            ' before they reach the SQL. For example, "I, X ,R" becomes " 'I', 'R',", and dropping
            ' the final comma gives "AND H.fOP IN( 'I', 'R')". If no letter passes, no operation
            ' filter is added.
            If intPartnerID > 0 Then
                .CommandText &= " AND H.fPARTIDCOROBJECT = @PartnerID "
                .Parameters.Add("@PartnerID", SqlDbType.Int).Value = intPartnerID

                If Not String.IsNullOrWhiteSpace(operationTypes) Then
                    Dim sOpTypesCond As String = ""
                    Dim aOpTypes() As String = Split(operationTypes.Trim, ",")
                    For iIndex As Integer = 0 To UBound(aOpTypes)
                        If Not String.IsNullOrWhiteSpace(aOpTypes(iIndex)) Then
                            If aOpTypes(iIndex).Trim = "I" OrElse aOpTypes(iIndex).Trim = "R" OrElse aOpTypes(iIndex).Trim = "T" OrElse aOpTypes(iIndex).Trim = "O" OrElse aOpTypes(iIndex).Trim = "B" OrElse aOpTypes(iIndex).Trim = "W" OrElse aOpTypes(iIndex).Trim = "V" Then
                                sOpTypesCond &= " '" & aOpTypes(iIndex).Trim & "',"
                            End If
                        End If
                    Next
                    If Not String.IsNullOrWhiteSpace(sOpTypesCond) Then .CommandText &= " AND H.fOP IN(" & Left(sOpTypesCond, Len(sOpTypesCond) - 1) & ") "
                Else
                    ' With a partner but no types given, the same seven letters are passed,
                    ' separated by spaces, to StringExtension.CreateListCondition.
                    .CommandText &= _
                        StringExtension.CreateListCondition("+ I R T O B W V", "H.fOP", " ", True) & " "
                End If
            ElseIf Not String.IsNullOrWhiteSpace(operationTypes) Then
                ' Without a partner, the caller's comma-separated list goes to CreateListCondition
                ' unchecked, with the same "+ " prefix.
                .CommandText &=
                    StringExtension.CreateListCondition("+ " & operationTypes, "H.fOP", ",", True) & " "
            End If

            If Not String.IsNullOrWhiteSpace(currCode) Then
                .CommandText &= " AND H.fCUR = @CurrCode "
                .Parameters.Add("@CurrCode", SqlDbType.NChar, 3).Value = currCode
            End If

            ' Restricts the journal to a single party row and sorts it in time order within the
            ' day.
            If onlyForTAccount Then
                .CommandText &=
                    " AND H.fPARTYBASE = @PartyBase " &
                    "AND H.fPARTYROW = @PartyRow "
                .Parameters.Add("@PartyBase", SqlDbType.UniqueIdentifier).Value = partyBase
                .Parameters.Add("@PartyRow", SqlDbType.Int).Value = partyRow

                .CommandText &=
                    " ORDER BY H.fDATE, H.fORDERNUM, H.fBASE, H.fTRANS "

            ElseIf key Is Nothing Then

                ' ORDER BY is added only when no key is given or when onlyForTAccount is set; a
                ' keyed query for a single base comes back unsorted.
                .CommandText &=
                    " ORDER BY H.fDATE, H.fORDERNUM, " &
                    "H.fBASE, H.fTRANS "
            End If
        End With
        Return objRes
    End Function

    ''' <summary>
    ''' Builds the same kind of journal over QWHI, with employees and departments in place of
    ''' storage, account and partner filters, and returns it unexecuted for the caller to run and
    ''' dispose.
    ''' </summary>
    Friend Function CreateRSForQWOperationsJournal(ByVal dBeginDate As Date?, ByVal dEndDate As Date?, ByVal Department As String, ByVal EmplID As Integer, ByVal MaterialGroup As String, ByVal QWID As Integer, ByVal OperationTypes As String, _
                                                    ByVal CurrCode As String, ByVal ShowParties As Boolean, ByVal ShowCurrencies As Boolean, ByVal Key As Object) As SqlClient.SqlCommand
        Dim objRes As New SqlClient.SqlCommand
        With objRes
            .Connection = myBOS.Connection
            .CommandTimeout = myBOS.ReportQueryTimeout

            .CommandText = "SELECT   H.fDATE, H.fDOCNUM, H.fBASE , H.fPARTIDCOROBJECT, H.fOTHERCOROBJECT " & _
                            ", H.fMTID, H.fCUR, H.fCOMMENT , H.fFADEPARTMENT, H.fDBCR, H.fOP " & _
                            ", H.fQTY, H.fCOSTSUMM, E.fEMPLCODE, E.fCAPTION AS EMPLNAME "

            If ShowCurrencies Then .CommandText &= ", H.fCURCOSTSUMM "

            ' The party columns include P.fVAT here, which the material journal does not select.
            If ShowParties Then .CommandText &= _
                                    ", P.fDATE AS INCOMEDATE, P.fPARTID, IsNull(D.fDOCNUM,'') AS PARTYDOCNUM " & _
                                    ", IsNull(D.fDOCTYPE, 0) AS fDOCTYPE, IsNull(PPART.fPARTCODE, '') AS PARTYPARTCODE " & _
                                    ", IsNull(PPART.fCAPTION, '') AS PARTYPARTCAPTION " & _
                                    ", P.fCOST, P.fCOSTVAT, P.fVAT "
            .CommandText &= ", M.fMTCODE, M.fCAPTION, M.fUNIT " & _
                            ", M.fGROUP, M.fDESCR, M.fEXPMETHOD " & _
                            ", IsNull(PART.fPARTCODE, '') AS fPARTCODE " & _
                          ", IsNull(PART.fCAPTION , '') AS fPARTCAPTION " & _
    " FROM QWHI AS H WITH(#Lock#) "

            If ShowParties Then .CommandText &= _
                    "        INNER JOIN QWPARTIES AS P WITH(#Lock#) " & _
                    "                ON (H.fPARTYBASE = P.fPARTYBASE " & _
                    "               AND  H.fPARTYROW = P.fPARTYROW)" & _
                    "   LEFT OUTER JOIN PARTNERS AS PPART WITH(#Lock#) " & _
                    "                ON (P.fPARTID = PPART.fPARTID)" & _
                    "   LEFT OUTER JOIN DOCUMENTS AS D WITH(#Lock#) " & _
                    "                ON (H.fPARTYBASE = D.fISN) "

            ' The inner join to EMPLOYEES drops history rows with no matching employee, and the
            ' employee code and name also drive the ordering.
            .CommandText &= "        INNER JOIN MATERIALS AS M WITH(#Lock#) " & _
                            "                ON (H.fMTID = M.fMTID) " & _
                            "        INNER JOIN EMPLOYEES AS E WITH(#Lock#) " & _
                            "                ON (H.fEMPLID = E.fEMPLID)" & _
                            "   LEFT OUTER JOIN PARTNERS AS PART WITH(#Lock#) " & _
                            "                ON (H.fPARTIDCOROBJECT = PART.fPARTID) "

            ' The GR join and the group filter below share this condition, so the alias exists
            ' only when it is referenced.
            If QWID <= 0 AndAlso Not String.IsNullOrWhiteSpace(MaterialGroup) Then .CommandText &= _
                    "   INNER JOIN MATERGRP AS GR WITH(#Lock#) " & _
                    "           ON (GR.fCODE = M.fGROUP) "

            ' Both dates are needed for the range; otherwise "WHERE 1 = 1" lets the AND conditions
            ' follow.
            If dBeginDate.HasValue AndAlso dEndDate.HasValue Then
                .CommandText &= " WHERE H.fDATE BETWEEN @DateBegin AND @DateEnd "
                .Parameters.Add("@DateBegin", SqlDbType.SmallDateTime).Value = dBeginDate.Value
                .Parameters.Add("@DateEnd", SqlDbType.SmallDateTime).Value = dEndDate.Value
            Else
                .CommandText &= " WHERE 1 = 1 "
            End If

            If Key IsNot Nothing Then
                .CommandText &= " AND H.fBASE = @Base "
                .Parameters.Add("@Base", SqlDbType.UniqueIdentifier).Value = CType(Key, Guid)
            End If

            ' QWID is matched against H.fMTID, and the group filter below runs only when QWID is
            ' not positive.
            If QWID > 0 Then
                .CommandText &= " AND H.fMTID = @MTID "
                .Parameters.Add("@MTID", SqlDbType.Int).Value = QWID
            ElseIf Not String.IsNullOrWhiteSpace(MaterialGroup) Then
                Dim rowMTGroup As MTGroupRow = myBOS.Cache.MTGroup().GetMTGroupByCode(MaterialGroup, True)
                If rowMTGroup Is Nothing Then
                    Throw New ASException(String.Format(Resources.Resources.MTGroupCodeNotExist, MaterialGroup.Trim))
                End If

                .CommandText &= " AND (GR.fCODE = @MTGroup OR GR.fPATH LIKE @Path) "
                .Parameters.Add("@MTGroup", SqlDbType.NChar, 5).Value = MaterialGroup
                .Parameters.Add("@Path", SqlDbType.NVarChar, 50).Value = rowMTGroup.Path.Trim & "!" & "%"
            End If

            If Not String.IsNullOrWhiteSpace(Department) Then
                .CommandText &= " AND H.fFADEPARTMENT = @Department "
                .Parameters.Add("@Department", SqlDbType.NChar, 3).Value = Department
            End If

            If EmplID > 0 Then
                .CommandText &= " AND H.fEMPLID = @EmplID "
                .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID
            End If

            ' Operation types are passed comma-separated to CreateListCondition without the
            ' per-letter check used for partners in the material journal.
            If Not String.IsNullOrWhiteSpace(OperationTypes) Then .CommandText &=
                    StringExtension.CreateListCondition("+ " & OperationTypes, "H.fOP", ",", True) & " "

            If Not String.IsNullOrWhiteSpace(CurrCode) Then
                .CommandText &= " AND H.fCUR = @CurrCode "
                .Parameters.Add("@CurrCode", SqlDbType.NChar, 3).Value = CurrCode
            End If

            ' Sorting is by date, department and employee, then order number and transaction; it
            ' is skipped when a key narrows the query to one base.
            If Key Is Nothing Then .CommandText &=
                " ORDER BY H.fDATE, H.fFADEPARTMENT, E.fEMPLCODE, E.fCAPTION, " &
                "H.fORDERNUM, H.fTRANS "
        End With
        Return objRes
    End Function

#End Region
#End Region

End Class
