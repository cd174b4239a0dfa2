' Builds SqlCommand objects for report recordsets and looks up material and service IDs by
' barcode, as part of the CommonServices class. Every command uses the connection and report
' timeout taken from myBOS. Each one is returned without being executed, and the #Lock# markers in
' the SQL text are left unchanged. The sales journal builder assembles a common table expression
' of sale rows for materials, services and fixed assets, then joins documents, invoice and return
' lists and partners to it, and either sums the rows or lists them per party. The other builders
' pick a stored procedure, or a filtered query over saved HR documents, depending on which
' arguments are filled in.
Imports QuataVik.Core

Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Documents
Imports QuataVik.Accountant.BusinessObjects.Resources


Partial Public Class CommonServices
	Inherits Core.CommonServicesBase
#Region "Protected Members"
#End Region

#Region "Reports"
       ''' <summary>
       ''' Builds the sales journal query in two stages: a CTE named T over SALES, then an outer
       ''' SELECT that joins document and partner data to T. Unused ID filters are passed as -1, and
       ''' unused text filters as blank or Nothing. For example, with all IDs at -1 and no material,
       ''' group or storage filter, all three item branches run and are joined with UNION ALL. With
       ''' only ServiceID = 5, only the services branch runs. With only MTID = 7, only the materials
       ''' branch runs.
       ''' </summary>
       Friend Function CreateRSForSalesJournal(dBeginDate As Date?, dEndDate As Date?, _
                                          Storage As String, MaterialGroup As String, MTID As Int32, _
                                          ServiceID As Int32, FAID As Int32, _
                                          SyntExpAcc As String, SyntIncAcc As String, _
                                          PartnerType As String, intPartnerID As Int32, _
                                          OperationTypes As String, CurrCode As String, _
                                          ShowByDiffParties As Boolean, ShowCurrencies As Boolean, _
                                          ShowVATSumma As Boolean, Key As Object, ShowAdditionalCols As Boolean) As SqlClient.SqlCommand
           Dim cmd As New SqlClient.SqlCommand
           Dim SuitedColumns As String = ""
           Dim sSelect As String = ""
           ' Despite its name, this flag records whether a SELECT has already been written into
           ' the CTE. Each later branch checks it to decide whether to put UNION ALL before its
           ' own SELECT.
           Dim IsServiceFAItems As Boolean = False
           ' Any material-side filter (a material ID, a group or a storage) limits the CTE to the
           ' materials branch unless ServiceID or FAID is also given. MTID = 0 also counts, even
           ' though no item filter is then applied for it.
           Dim IsMaterialItems As Boolean = MTID <> -1 OrElse Not String.IsNullOrWhiteSpace(MaterialGroup) OrElse Not String.IsNullOrWhiteSpace(Storage)
           IsServiceFAItems = False
           With cmd
               .Connection = myBOS.Connection
               .CommandTimeout = myBOS.ReportQueryTimeout
               'first Suited
               SuitedColumns = " S.fDATE, S.fBASE , S.fITEMTYPE, S.fITEMID, S.fCUR , " + _
                               "S.fSTORAGE, S.fANALYTIC1, S.fANALYTIC2, S.fOP, S.fROWID, S.fTRANS , " + _
                               "S.fQTY, S.fCOSTSUMM, S.fSUMM, S.fCURSUMM, S.fDBCR, S.fPARTYBASE, S.fPARTYROW "
               ' The VAT columns exist in T only when ShowVATSumma is set, so the outer query
               ' reads them under the same flag on the lines further down. The two conditions must
               ' stay in step.
               If ShowVATSumma Then
                   SuitedColumns &= ", S.fCOSTVATSUMM, S.fVATSUMM "
               End If

               .CommandText = "WITH T AS ("

               ' The materials branch runs when a material filter is present, or when neither a
               ' service nor a fixed asset is requested.
               If IsMaterialItems OrElse (ServiceID = -1 AndAlso FAID = -1) Then
                   .CommandText &= " SELECT " + SuitedColumns + ", M.fMTCODE AS ITEMCODE, M.fCAPTION AS ITEMCAPTION, " + _
                                                                "M.fUNIT AS UNIT, M.fGROUP AS GRP, M.fDESCR AS DESCR, " + _
                                                                "M.fEXPMETHOD AS fEXPMETHOD , " + _
                                                                "IsNull(M.fBODY, '') AS PRODUCTBODY, " + _
                                                                "'' AS SERVICEBODY "
                   If ShowAdditionalCols Then
                       .CommandText &= ", M.fVAT AS AdditionalColVAT, M.fFULLCAPTION, M.fCPACODE "
                   End If

                   ' The item type is compared as a quoted string built from the enum's integer
                   ' value. Rows of other item types never match this join.
                   .CommandText &= " FROM SALES AS S WITH(#Lock#)  " + _
                                   "  INNER JOIN MATERIALS AS M WITH(#Lock#)          " + _
                                   "  ON (S.fITEMID = M.fMTID " + _
                                   "          AND  S.fITEMTYPE = '" & CInt(InvoiceRowType.Materials) & "') "
                   ' MATERGRP is joined under exactly the same condition as the group filter
                   ' below, because that filter refers to the GR alias.
                   If MTID <= 0 AndAlso Not String.IsNullOrWhiteSpace(MaterialGroup) Then
                       .CommandText &= " " + _
                                   "  INNER JOIN MATERGRP AS GR WITH(#Lock#)          " + _
                                   "  ON (GR.fCODE = M.fGROUP) "
                   End If
                   ' No WHERE exists yet, so these AND conditions extend the ON clause of the last
                   ' inner join written. For inner joins this filters rows in the same way a WHERE
                   ' would.
                   If MTID > 0 Then
                       .CommandText &= " AND S.fITEMID = @MTID "
                       .Parameters.Add("@MTID", SqlDbType.Int).Value = MTID
                   ElseIf Not String.IsNullOrWhiteSpace(MaterialGroup) Then
                       ' The group code is checked against the cache first. An unknown code raises
                       ' ASException with the trimmed code, before any SQL is run.
                       Dim mtgr As MTGroupRow = myBOS.Cache.MTGroup.GetMTGroupByCode(MaterialGroup, True)
                       If mtgr Is Nothing Then
                           Throw New ASException(String.Format(Resources.Resources.MTGroupCodeNotExist, MaterialGroup.Trim))
                       End If
                       .CommandText &= " AND (GR.fCODE = @MTGroup OR GR.fPATH LIKE @Path) "
                       .Parameters.Add("@MTGroup", SqlDbType.NChar, 5).Value = MaterialGroup
                       ' The group's trimmed path followed by "!%" matches every fPATH that begins
                       ' with that path and a "!". Together with the exact code match, this takes
                       ' in the group and the groups nested under it.
                       .Parameters.Add("@Path", SqlDbType.NVarChar, 50).Value = mtgr.Path.Trim & "!%"
                   End If
                   ' Storage narrows only the materials branch. A storage value also sets
                   ' IsMaterialItems, so the service and fixed-asset branches then run only if
                   ' their own IDs are given.
                   If Not String.IsNullOrWhiteSpace(Storage) Then
                       .CommandText &= " AND S.fSTORAGE = @Storage "
                       .Parameters.Add("@Storage", SqlDbType.NChar, 3).Value = Storage
                   End If
                   IsServiceFAItems = True
               End If

               ' The services branch runs for an explicit ServiceID, or when nothing points to
               ' materials or fixed assets.
               If (ServiceID <> -1 OrElse (FAID = -1 AndAlso Not IsMaterialItems)) Then
                   If IsServiceFAItems Then
                       .CommandText &= " UNION ALL "
                   End If
                   ' Columns that belong only to materials are filled with empty strings here.
                   ' Every branch of the UNION ALL must produce the same number and order of
                   ' columns.
                   .CommandText &= "SELECT " + SuitedColumns + ", SERV.fSERVCODE AS ITEMCODE, " + _
                                                               "SERV.fCAPTION AS ITEMCAPTION , " + _
                                                               "SERV.fUNIT AS UNIT, '' AS GRP, " + _
                                                               "'' AS DESCR, " + _
                                                               "'' AS fEXPMETHOD , " + _
                                                               "'' AS PRODUCTBODY, " + _
                                                               "IsNull(SERV.fBODY, '') AS SERVICEBODY "
                   ' These three extra columns mirror the three that the materials branch adds
                   ' when ShowAdditionalCols is set, which keeps the union aligned.
                   If ShowAdditionalCols Then
                       .CommandText &= ", SERV.fVAT AS AdditionalColVAT, SERV.fFULLCAPTION  "
                       .CommandText &= ", '' AS fCPACODE "
                   End If
                   .CommandText &= " FROM SALES AS S WITH(#Lock#)  " + _
                                   "  INNER JOIN SERVICES AS SERV WITH(#Lock#)          " + _
                                   "  ON (S.fITEMID = SERV.fSERVID " + _
                                   "          AND  S.fITEMTYPE = '" & CInt(InvoiceRowType.Services) & "') "
                   If ServiceID <> -1 Then
                       .CommandText &= " AND S.fITEMID = @ServID "
                       .Parameters.Add("@ServID", SqlDbType.Int).Value = ServiceID
                   End If
                   IsServiceFAItems = True
               End If

               ' The fixed-asset branch runs for an explicit FAID, or when neither a service nor a
               ' material filter is present.
               If (FAID <> -1 OrElse (ServiceID = -1 AndAlso Not IsMaterialItems)) Then
                   If IsServiceFAItems Then
                       .CommandText &= " UNION ALL "
                   End If
                   .CommandText &= "SELECT " + SuitedColumns + ",  F.fINVNUMCODE AS ITEMCODE, " + _
                                                               "F.fCAPTION  AS ITEMCAPTION , " + _
                                                               "'' AS UNIT, '' AS GRP, " + _
                                                               "'' AS DESCR, '' AS fEXPMETHOD , " + _
                                                               "'' AS PRODUCTBODY, " + _
                                                               "'' AS SERVICEBODY "
                   If ShowAdditionalCols Then
                       ' The fixed-asset VAT type is turned into a bit (1 when fVATTYPE is '1',
                       ' otherwise 0). This gives AdditionalColVAT the same shape as the VAT flags
                       ' in the other branches.
                       .CommandText &= ", cast((case F.fVATTYPE when '1' then 1 else 0 end) as bit) AS AdditionalColVAT " + _
                                       ", F.fFULLCAPTION, '' AS fCPACODE "
                   End If

                   .CommandText &= " FROM SALES AS S WITH(#Lock#)  " + _
                                   "  INNER JOIN FAINVNUM AS F WITH(#Lock#)          " + _
                                   "  ON (S.fITEMID = F.fINVNUMID " + _
                                   "          AND  S.fITEMTYPE = '" & CInt(InvoiceRowType.FixedAssets) & "') "
                   If FAID <> -1 Then
                       .CommandText &= " AND S.fITEMID = @FAID "
                       .Parameters.Add("@FAID", SqlDbType.Int).Value = FAID
                   End If

               End If

               ' Closes the CTE. Everything after this point is the single outer SELECT over T.
               .CommandText &= ") "

               'second Selecting Columns
               sSelect = "  T.fDATE, D.fDOCNUM, T.fBASE , T.fITEMTYPE, " + _
                           "T.fITEMID, T.fCUR, D.fCOMMENT , " + _
                           "T.fSTORAGE, T.fANALYTIC1, T.fANALYTIC2, T.fOP, " + _
                           "T.fROWID, D.fPARTID, T.ITEMCODE, " + _
                           "T.ITEMCAPTION, T.UNIT, T.GRP, T.DESCR, " + _
                           "T.fEXPMETHOD, D.fORDERNUM, D.fVATTYPE , " + _
                           "T.PRODUCTBODY, T.SERVICEBODY "
               ' sSelect is used twice: once as the plain column list in the outer SELECT, and
               ' again later as the GROUP BY list. Every column selected without aggregation has
               ' to be present in it.
               If ShowAdditionalCols Then
                   sSelect &= ",  T.fFULLCAPTION, T.fCPACODE "
               End If
               ' D1 is the base document of the sale document, joined through fBASEISN. Its date
               ' and number come back as NULL when the sale has no base document.
               .CommandText &= " SELECT " + sSelect + ",  D1.fDATE AS BASEDOCDATE, D1.fDOCNUM AS BASEDOCNUM  "
               ' Row details are taken from the invoice list row when one exists, and otherwise
               ' from the return-from-customer list row. The item name falls back to the item
               ' caption from T.
               .CommandText &= ", IsNull(INVLLIST.fUNITBRIEF, RETLIST.fUNITBRIEF) AS fUNITBRIEF , " + _
                                   "IsNull(INVLLIST.fITEMNAME, T.ITEMCAPTION) AS fITEMNAME , " + _
                                   "IsNull(INVLLIST.fVAT, RETLIST.fVAT) AS fITEMVAT , " + _
                                   "IsNull(INVLLIST.fACCINCOME, RETLIST.fACCINCOME) AS fACCINCOME , " + _
                                   "IsNull(INVLLIST.fACCEXPENSE, RETLIST.fACCEXPENSE) AS fACCEXPENSE , " + _
                                   "IsNull(INVLLIST.fDISCOUNT, 0) AS fDISCOUNT "
               ' The buyer account is read out of the document body by a database function. The
               ' same expression is repeated in GROUP BY, because sSelect does not contain it.
               .CommandText &= ", dbo.asf_GetRekvValue(D.fBODY, 'BUYERACC') AS BUYERACC , " + _
                               "IsNull(PART.fTYPE, '') AS fPARTTYPE , IsNull(PART.fPARTCODE, '') AS fPARTCODE, " + _
                               "IsNull(PART.fCAPTION , '') AS fPARTCAPTION "
               If ShowAdditionalCols Then
                   .CommandText &= ", T.AdditionalColVAT AS AdditionalColVAT "
                   ' By this point sSelect has already been written into the SELECT, so
                   ' AdditionalColVAT added here reaches only the GROUP BY. It is selected
                   ' separately on the line above.
                   sSelect &= ", T.AdditionalColVAT "
               End If

               'finally Dates
               sSelect &= ", D1.fDATE, D1.fDOCNUM, " + _
                           "IsNull(INVLLIST.fUNITBRIEF, RETLIST.fUNITBRIEF) , " + _
                           "IsNull(INVLLIST.fITEMNAME, T.ITEMCAPTION) , " + _
                           "IsNull(INVLLIST.fVAT, RETLIST.fVAT) , " + _
                           "IsNull(INVLLIST.fACCINCOME, RETLIST.fACCINCOME) , " + _
                           "IsNull(INVLLIST.fACCEXPENSE, RETLIST.fACCEXPENSE) , " + _
                           "INVLLIST.fDISCOUNT "
               sSelect &= ", PART.fTYPE, " + _
                           "PART.fPARTCODE, " + _
                           "PART.fCAPTION, " + _
                           "PART.fTAXCODE "

               ' In summary mode each amount is signed by fDBCR: 0 counts negative, any other
               ' value counts positive. For example, quantities of 5 with fDBCR 0 and 3 with fDBCR
               ' 1 in one group add up to -2.
               If Not ShowByDiffParties Then
                   .CommandText &= ", SUM(T.fQTY      * (CASE T.fDBCR WHEN 0 then -1 ELSE 1 END)) AS fQTY , " + _
                                   "SUM(T.fCOSTSUMM * (CASE T.fDBCR WHEN 0 then -1 ELSE 1 END)) AS fCOSTSUMM , " + _
                                   "SUM(T.fSUMM * (CASE T.fDBCR WHEN 0 then -1 ELSE 1 END)) AS fSUMM "
               Else
                   ' In per-party mode, rows are not grouped and each sale row keeps its own
                   ' transaction and amounts. It also gets its party's income date, document,
                   ' partner and cost, with defaults when no party row matches.
                   .CommandText &= ", T.fTRANS, T.fQTY, T.fCOSTSUMM, T.fSUMM " + _
                                   ", IsNull(P.fDATE, '') AS INCOMEDATE, IsNull(P.fPARTID, -1) AS fPARTID , " + _
                                       "IsNull(DP.fDOCNUM, '' ) AS PARTYDOCNUM, IsNull(DP.fDOCTYPE, 0) AS fDOCTYPE, " + _
                                       "IsNull(PPART.fPARTCODE, '') AS PARTYPARTCODE , " + _
                                       "IsNull(PPART.fCAPTION , '') AS PARTYPARTCAPTION , " + _
                                       "IsNull(P.fCOST, 0) AS fCOST, IsNull(P.fCOSTVAT, 0) AS fCOSTVAT "
               End If
               ' The VAT and currency sums follow the same choice between signed SUM and raw
               ' column, so they stay consistent with the grouping mode.
               If ShowVATSumma Then
                   If Not ShowByDiffParties Then
                       .CommandText &= ", SUM(T.fCOSTVATSUMM * (CASE T.fDBCR WHEN 0 then -1 ELSE 1 END)) AS fCOSTVATSUMM , " + _
                                       "SUM(T.fVATSUMM     * (CASE T.fDBCR WHEN 0 then -1 ELSE 1 END)) AS fVATSUMM "
                   Else
                       .CommandText &= ", T.fCOSTVATSUMM, T.fVATSUMM "
                   End If
               End If
               If ShowCurrencies Then
                   If Not ShowByDiffParties Then
                       .CommandText &= ", SUM(T.fCURSUMM * (CASE T.fDBCR WHEN 0 then -1 ELSE 1 END)) AS fCURSUMM "
                   Else
                       .CommandText &= ", T.fCURSUMM  "
                   End If
               End If

               ' The sale document is an inner join, so rows whose fBASE has no DOCUMENTS row are
               ' dropped. Every other joined table is optional.
               .CommandText &= " FROM T " + _
                               "      INNER JOIN DOCUMENTS AS D WITH(#Lock#)          " + _
                               "     ON (T.fBASE = D.fISN) " + _
                               "      LEFT JOIN DOCUMENTS AS D1 WITH(#Lock#)          " + _
                               "     ON (D.fBASEISN = D1.fISN) " + _
                               " LEFT OUTER JOIN MTINVOICELIST AS INVLLIST WITH(#Lock#)          " + _
                               "     ON (T.fBASE = INVLLIST.fISN AND T.fROWID = INVLLIST.fROWID) " + _
                               " LEFT OUTER JOIN MTRETFROMCUSTLIST AS RETLIST WITH(#Lock#)          " + _
                               "     ON (T.fBASE = RETLIST.fISN AND T.fROWID = RETLIST.fROWID) " + _
                               " LEFT OUTER JOIN PARTNERS AS PART WITH(#Lock#)          " + _
                               "     ON (D.fPARTID = PART.fPARTID) "
               ' PARTTYPE is joined only under the same condition that later filters on PT. When a
               ' specific partner is given, the type filter is ignored.
               If intPartnerID = -1 AndAlso Not String.IsNullOrWhiteSpace(PartnerType) Then
                   .CommandText &= " " + _
                                   " LEFT OUTER JOIN PARTTYPE AS PT WITH(#Lock#)           " + _
                                   "     ON (PT.fCODE = PART.fTYPE) "
               End If
               ' The party tables are joined only in per-party mode, because only that mode
               ' selects P, DP and PPART columns.
               If ShowByDiffParties Then
                   .CommandText &= " " + _
                                  " LEFT OUTER JOIN DOCUMENTS AS DP WITH(#Lock#)           " + _
                                  "     ON (T.fPARTYBASE = DP.fISN)  " + _
                                  " LEFT OUTER JOIN PARTIES AS P WITH(#Lock#)           " + _
                                  "     ON (T.fPARTYBASE = P.fPARTYBASE " + _
                                            "              AND  T.fPARTYROW = P.fPARTYROW)  " + _
                                  " LEFT OUTER JOIN PARTNERS AS PPART WITH(#Lock#)           " + _
                                  "     ON (P.fPARTID = PPART.fPARTID) "
               End If

               ' The date range is applied only when both ends are given. If only one date is set,
               ' the query returns all dates. The "1 = 1" placeholder lets every later filter
               ' begin with AND.
               If dBeginDate.HasValue AndAlso dEndDate.HasValue Then
                   .CommandText &= " WHERE T.fDATE BETWEEN @DateBegin AND @DateEnd "
                   .Parameters.Add("@DateBegin", SqlDbType.SmallDateTime).Value = dBeginDate.Value
                   .Parameters.Add("@DateEnd", SqlDbType.SmallDateTime).Value = dEndDate.Value
               Else
                   .CommandText &= " WHERE 1 = 1 "
               End If
               ' Key has to be a boxed Guid, and any other type makes CType throw. A key restricts
               ' the journal to one sale document and also turns off the ORDER BY at the end.
               If Not Key Is Nothing Then
                   .CommandText &= " AND T.fBASE = @Base "
                   .Parameters.Add("@Base", SqlDbType.UniqueIdentifier).Value = CType(Key, Guid)
               End If

               ' These account filters compare INVLLIST columns only. Rows found only in the
               ' return list have NULL there, so they fail the comparison and are excluded
               ' whenever an account is given.
               If Not String.IsNullOrWhiteSpace(SyntExpAcc) Then
                   .CommandText &= " AND INVLLIST.fACCEXPENSE = @ExpAcc "
                   .Parameters.Add("@ExpAcc", SqlDbType.NVarChar, 12).Value = SyntExpAcc
               End If
               If Not String.IsNullOrWhiteSpace(SyntIncAcc) Then
                   .CommandText &= " AND INVLLIST.fACCINCOME = @IncAcc "
                   .Parameters.Add("@IncAcc", SqlDbType.NVarChar, 12).Value = SyntIncAcc
               End If
               If intPartnerID <> -1 Then
                   .CommandText &= " AND D.fPARTID = @PartnerID "
                   .Parameters.Add("@PartnerID", SqlDbType.Int).Value = intPartnerID
               ElseIf Not String.IsNullOrWhiteSpace(PartnerType) Then
                   ' An unknown partner group code raises ASException in the same way as an
                   ' unknown material group. The path pattern then includes nested partner types.
                   Dim prg As PartnerGroupRow = myBOS.Cache.PartnerGroup.GetPartnerGroupByCode(PartnerType)
                   If prg Is Nothing Then
                       Throw New ASException(String.Format(Resources.Resources.PartnerGroupCodeNotExist, PartnerType.Trim))
                   End If
                   .CommandText &= " AND (PT.fCODE = @PRGroup OR PT.fPATH LIKE @PartPath) "
                   .Parameters.Add("@PRGroup", SqlDbType.NChar, 5).Value = PartnerType
                   .Parameters.Add("@PartPath", SqlDbType.NVarChar, 50).Value = prg.Path.Trim & "!%"
               End If
               If Not String.IsNullOrWhiteSpace(OperationTypes) Then
                   ' The comma-separated operation-type list is turned into a condition on T.fOP
                   ' by StringExtension.CreateListCondition, with a "+ " prefix added to the list.
                   .CommandText &= StringExtension.CreateListCondition("+ " & OperationTypes, "T.fOP", ",", True) & " "
               End If
               If Not String.IsNullOrWhiteSpace(CurrCode) Then
                   .CommandText &= " AND T.fCUR = @CurrCode "
                   .Parameters.Add("@CurrCode", SqlDbType.NChar, 3).Value = CurrCode
               End If
               ' GROUP BY is added only in summary mode, where the amounts are aggregated.
               If Not ShowByDiffParties Then
                   .CommandText &= " GROUP BY " + sSelect + ", dbo.asf_GetRekvValue(D.fBODY, 'BUYERACC') "
               End If
               ' A general journal is sorted by date, order number, document number and storage,
               ' and per-party rows are also sorted by transaction. A single-document query (Key
               ' given) is left unsorted.
               If Key Is Nothing Then
                   .CommandText &= " ORDER BY T.fDATE, D.fORDERNUM, D.fDOCNUM, T.fSTORAGE "
                   If ShowByDiffParties Then
                       .CommandText &= ", T.fTRANS"
                   End If
               End If
           End With
           ' The caller receives the command unexecuted and is responsible for running and
           ' disposing of it.
           Return cmd
       End Function

       ''' <summary>
       ''' Picks one of three stored procedures. With no storage, it lists all materials with
       ''' prices. With a storage and a blank price list type, it reports availability without
       ''' prices. With both, it reports availability with prices. When no currency is passed,
       ''' myBOS.NCC is used.
       ''' </summary>
       Friend Function CreateRSForMTAvailabilityForMTDocs(dAsOfDate As Date, Storage As String, Optional PriceListType As String = "1", Optional Curr As String = Nothing) As SqlClient.SqlCommand
           If Curr Is Nothing Then Curr = myBOS.NCC
           Dim cmd As New SqlClient.SqlCommand
           With cmd
               .Connection = myBOS.Connection
               .CommandType = CommandType.StoredProcedure
               .CommandTimeout = myBOS.ReportQueryTimeout
               .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = dAsOfDate
               ' Without a storage, the price list type is always sent, even if it is blank.
               If String.IsNullOrWhiteSpace(Storage) Then
                   .CommandText = "asp_getMTListwithPrices"
                   .Parameters.Add("@Cur", SqlDbType.NChar, 3).Value = Curr
                   .Parameters.Add("@PriceListType", SqlDbType.Char, 1).Value = PriceListType
               Else
                   .Parameters.Add("@Storage", SqlDbType.NChar, 3).Value = Storage.Trim
                   If String.IsNullOrWhiteSpace(PriceListType) Then
                       .CommandText = "asp_getMTAvailwithoutPrices"
                   Else
                       .CommandText = "asp_getMTAvailwithPrices"
                       .Parameters.Add("@PriceListType", SqlDbType.Char, 1).Value = PriceListType
                       .Parameters.Add("@Cur", SqlDbType.NChar, 3).Value = Curr
                   End If
               End If
           End With
           Return cmd
       End Function
       ''' <summary>
       ''' If either the department or the employee code is blank, the parameterless list procedure
       ''' is called and dAsOfDate is ignored. Otherwise the employee code is resolved to an ID
       ''' first, and the availability procedure receives the date, the trimmed department and that
       ''' ID.
       ''' </summary>
       Friend Function CreateRSForQWAvailabilityForQWDocs(dAsOfDate As Date, FADep As String, EmplCode As String) As SqlClient.SqlCommand
           Dim cmd As New SqlClient.SqlCommand
           With cmd
               .Connection = myBOS.Connection
               .CommandType = CommandType.StoredProcedure
               .CommandTimeout = myBOS.ReportQueryTimeout
               If String.IsNullOrWhiteSpace(FADep) OrElse String.IsNullOrWhiteSpace(EmplCode) Then
                   .CommandText = "asp_getQWList"
               Else
                   .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = dAsOfDate
                   .Parameters.Add("@FADep", SqlDbType.NChar, 3).Value = FADep.Trim
                   .Parameters.Add("@EmplID", SqlDbType.Int).Value = GetEmployeeIDFromEmployeeCode(myBOS, EmplCode)
                   .CommandText = "asp_getQWAvailList"
               End If
           End With
           Return cmd
       End Function
       ''' <summary>
       ''' Lists saved HR documents together with their department history, position history and
       ''' order rows. Employee, fee, position and department captions are joined in, with empty
       ''' defaults when no row matches.
       ''' </summary>
       Friend Function CreateRSForHROperationsJournal(dBeginDate As Date?, dEndDate As Date?, EmplID As Int32, Department As String, Position As String, DocType As String, Key As Object) As SqlClient.SqlCommand
           Dim cmd As New SqlClient.SqlCommand
           With cmd
               .Connection = myBOS.Connection
               .CommandTimeout = myBOS.ReportQueryTimeout
               .CommandText = "SELECT " & _
                           "  D.fDATE, DH.fORDERDATE AS DEPHIDATE, PH.fORDERDATE AS POSHIDATE," & _
                           " D.fISN, D.fDOCNUM, D.fDOCTYPE, D.fCOMMENT " & _
                           ", D.fEMPLIDRESPIN," & _
                           "  IsNull(E.fEMPLCODE, '') AS EMPLCODE, IsNull(E.fCAPTION, '') AS EMPLNAME " & _
                           ", IsNull(DH.fDEPARTMENT,'') AS fDEPARTMENT " & _
                           ", IsNull(PH.fPOSITION,'') AS fPOSITION " & _
                           ", IsNull(O.fFEEHOLD,'') AS fFEEHOLD" & _
                           ", IsNull(FH.fCAPTION,'') AS FHCAPTION" & _
                           ", IsNull(O.fSUMMA, 0) AS fSUMMA " & _
                           ", IsNull(P.fCAPTION, '') AS fPCAPTION" & _
                           ", IsNull(DP.fCAPTION, '') AS fDCAPTION" & _
                           " FROM  DOCUMENTS AS D        " & _
                           " LEFT JOIN WEMPLDEPHI AS DH WITH(#Lock#)                " & _
                           " ON (D.fISN = DH.fISN) " & _
                           "        LEFT JOIN WEMPLPOSITIONHI AS PH  WITH(#Lock#)                " & _
                           " ON (D.fISN = PH.fISN)" & _
                           "         LEFT JOIN WORDERS AS O  WITH(#Lock#)               " & _
                           " ON (O.fISN = D.fISN)" & _
                           "         LEFT JOIN WFEESHOLDS AS FH WITH(#Lock#)                " & _
                           " ON (O.fFEEHOLD = FH.fCODE)" & _
                           "         LEFT JOIN EMPLOYEES AS E WITH(#Lock#)               " & _
                           " ON (D.fEMPLIDRESPIN = E.fEMPLID OR O.fEMPLID = E.fEMPLID )" & _
                           "         LEFT JOIN POSITIONS AS P                " & _
                           " ON (PH.fPOSITION = P.fCODE)" & _
                           "        LEFT JOIN DEPARTMENTS As DP               " & _
                           " ON (DH.fDEPARTMENT = DP.fCODE)"
               ' A document falls in the period if any of its department order date, position
               ' order date or order date lies within the range. Both dates are needed for the
               ' filter to apply.
               If dBeginDate.HasValue AndAlso dEndDate.HasValue Then
                   .CommandText &= " WHERE ((DH.fORDERDATE BETWEEN @DateBegin AND @DateEnd) " & _
                                   " OR (PH.fORDERDATE BETWEEN @DateBegin And @DateEnd) " & _
                                   " OR (O.fDATE BETWEEN  @DateBegin And @DateEnd))"
                   .Parameters.Add("@DateBegin", SqlDbType.SmallDateTime).Value = dBeginDate.Value
                   .Parameters.Add("@DateEnd", SqlDbType.SmallDateTime).Value = dEndDate.Value
               Else
                   .CommandText &= " WHERE 1 = 1 "
               End If
               If Not Key Is Nothing Then
                   .CommandText &= " And D.fISN = @Base "
                   .Parameters.Add("@Base", SqlDbType.UniqueIdentifier).Value = CType(Key, Guid)
               End If
               ' Only positive employee IDs filter the list. Zero and -1 both mean all employees.
               If EmplID > 0 Then
                   .CommandText &= " And D.fEMPLIDRESPIN = @EmplID "
                   .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID
               End If
               If Not String.IsNullOrWhiteSpace(Department) Then
                   .CommandText &= " And DH.fDEPARTMENT = @Department "
                   .Parameters.Add("@Department", SqlDbType.NChar, 3).Value = Department
               End If
               If Not String.IsNullOrWhiteSpace(Position) Then
                   .CommandText &= " And PH.fPOSITION = @Position "
                   .Parameters.Add("@Position", SqlDbType.NChar, 3).Value = Position
               End If
               ' Only documents in the Saved state are listed. The enum value is written straight
               ' into the SQL text.
               .CommandText &= " And D.fDOCSTATE = " & DocumentState.Saved & " "
               ' A caller-supplied type list is comma-separated. Without one, the query is limited
               ' to four default HR and wage document types, given as a space-separated list.
               If Not String.IsNullOrWhiteSpace(DocType) Then
                   .CommandText &= StringExtension.CreateListCondition("+ " & DocType, "fDOCTYPE", ",", True) & " "
               Else
                   Dim sDocType As String = "+ " & CStr(DocumentType.HR_InOrderDoc) & " " & CStr(DocumentType.WG_AffirmWages) & " " & CStr(DocumentType.HR_OffOrderDoc) & " " & CStr(DocumentType.HR_TransferOrderDoc)
                   .CommandText &= StringExtension.CreateListCondition(sDocType, "D.fDOCTYPE", " ", True)
               End If

               ' The sort is by employee code, so documents of one employee appear together in
               ' date and order-number order.
               .CommandText &= " ORDER BY EMPLCODE, D.fDATE, D.fORDERNUM "
           End With
           Return cmd
       End Function
#End Region
	''' <summary>
	''' Returns the material ID for a barcode and, on success, hands back the loaded Material
	''' through ReturnedMaterialDoc. A blank barcode or a failed load returns -1 and leaves the
	''' ByRef argument unchanged.
	''' </summary>
	Public Function GetMaterialIDFromBarCode(BarCode As String, ByRef ReturnedMaterialDoc As Material) As Int32
		If Not String.IsNullOrWhiteSpace(BarCode) Then
			Dim mat As New Material(myBOS)
			If mat.LoadByBarCode(BarCode, False) Then
				ReturnedMaterialDoc = mat
				Return mat.MTID
			End If
		End If
		Return -1
	End Function
	''' <summary>
	''' Works the same way for services: on success it returns the service ID and the loaded
	''' Service, and otherwise returns -1 with ReturnedServiceDoc left as it was.
	''' </summary>
	Public Function GetServiceIDFromBarCode(BarCode As String, ByRef ReturnedServiceDoc As Service) As Int32
		If Not String.IsNullOrWhiteSpace(BarCode) Then
			Dim srv As New Service(myBOS)
			If srv.LoadByBarCode(BarCode, False) Then
				ReturnedServiceDoc = srv
				Return srv.ServID
			End If
		End If
		Return -1
	End Function
End Class
