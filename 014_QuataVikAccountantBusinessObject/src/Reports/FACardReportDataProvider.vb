' Builds a fixed-asset card report against SQL Server, either as one row per asset and calculation
' kind or as totals grouped by asset type, current state, or both. MakeSQLCommand assembles the
' query text from the filter properties, and for the grouped modes it starts from the shared CTE
' that GetFACardReportGroupByBaseSQL returns. BeforeFillRows caches the result column ordinals,
' ProcessDataReaderRow relies on them to turn each reader row into a DataRow, and AfterFillRows
' adjusts the collected Rows. FAGroupBy is read at every stage, so for each of its values the
' columns selected, the ordinals looked up and the row fields filled must stay in step. Lookup
' providers loaded in the constructor and the BOS caches turn codes into captions and reference
' rows.
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.DirectoriesInner
Imports QuataVik.Core
Imports QuataVik.Core.MetaData

Namespace Reports

''' <summary>
''' The nested DataRow is the row type. BOS supplies the connection, the query timeout and the type
''' and department caches used throughout.
''' </summary>
Public Class FACardReportDataProvider
    Inherits DataProviderBase(Of FACardReportDataProvider.DataRow, BusinessObjectsServer)

    ''' <summary>
    ''' Each of the three lookups is executed with no parameters here, so later per-row calls such
    ''' as mFACalculations.GetValueByKey read data that is already loaded. The row schema is derived
    ''' from the nested DataRow type.
    ''' </summary>
    Public Sub New(bos As BusinessObjectsServer)
        MyBase.New(bos)
        Me.LockMode = QuataVik.Core.LockReplacmentMode.ReadUnCommitted
        mFACalculations = bos.Data.GetFACalculationsDataProviderInnerDir()
        mFACalculations.Execute(Nothing)
        mTaxInvExpForms = bos.Data.GetTaxInvExportFormsDataProviderInnerDir()
        mTaxInvExpForms.Execute(Nothing)
        mFAStates = bos.Data.GetFAStatesDataProviderInnerDir()
        mFAStates.Execute(Nothing)
        Me.Schema = New ExtendableRowSchema(GetType(FACardReportDataProvider.DataRow))
    End Sub

    Public Property [Date] As Date
    Public Property InvNumID As Integer
    ''' <summary>
    ''' '1' selects the fFIN* columns and '2' the fTAX* columns. Detail mode tests with Contains, so
    ''' '12' gives both. The grouped modes test for an exact '1' or '2' and union both for any other
    ''' value.
    ''' </summary>
    Public Property Calc As String = ""
    Public Property FAType As String = ""
    Public Property Department As String = ""
    ''' <summary>
    ''' -1 disables the responsible-employee filter. The default 0 is treated as an actual employee
    ''' id.
    ''' </summary>
    Public Property EmplID As Integer
    ''' <summary>
    ''' '1' to '4' pick the operation codes PUR, PIO or RIO, TMP and OFF for the asset's latest
    ''' state operation. A blank value means no state filter.
    ''' </summary>
    Public Property State As String = ""
    ''' <summary>
    ''' Honoured only in detail mode. It adds the document, partner and maker columns to the ordinal
    ''' lookup and row filling, and it enables the remaining-life adjustment in AfterFillRows.
    ''' </summary>
    Public Property Extended As Boolean = False
    ''' <summary>
    ''' '1' groups totals by type, '2' by state, and '3' by state then type. Any other value,
    ''' including the default blank, gives the per-asset detail report.
    ''' </summary>
    Public Property FAGroupBy As String = ""

    Protected Overrides Function MakeSQLCommand() As System.Data.SqlClient.SqlCommand
        Dim cmd = New SqlClient.SqlCommand()

        ' The type cache is refreshed for every mode that reads fTYPE. The department cache is
        ' refreshed only when FAGroupBy is blank, for the department lookup in
        ' ProcessDataReaderRow's detail branch.
        If FAGroupBy <> "2" Then
            BOS.Cache.FATypes.ReloadIfNecessary()
            If String.IsNullOrWhiteSpace(FAGroupBy) Then
                BOS.Cache.FADepartments.ReloadIfNecessary()
            End If
        End If

        Select Case FAGroupBy
            Case "1"
                ' State is not passed in this branch, so grouping by type ignores the State
                ' filter. The base text ends inside an open WITH, so the SELECT appended here
                ' completes the statement. The LEFT join keeps every F group even when its type
                ' code has no FATYPES row.
                cmd = GetFACardReportGroupByBaseSQL(FAGroupBy, [Date], Calc, EmplID, Department, FAType)
                cmd.CommandText += "SELECT F.*, T.fCAPTION AS fTYPECAPTION FROM F LEFT OUTER JOIN FATYPES AS T WITH(#Lock#) " &
                                       "  ON F.fTYPE = T.fCODE ORDER BY F.fTYPE, F.fCALC DESC "
                Exit Select
            Case "2"
                cmd = GetFACardReportGroupByBaseSQL(FAGroupBy, [Date], Calc, EmplID, Department, FAType, State)
                ' State grouping needs no caption join. fSTATE holds the raw operation code, which
                ' ProcessDataReaderRow converts to a caption.
                cmd.CommandText += "SELECT F.* FROM F ORDER BY F.fSTATE, F.fCALC DESC "
                Exit Select
            Case "3"
                ' Passes State and joins FATYPES for the caption. Ordering is by state, then type,
                ' with the higher fCALC first in each.
                cmd = GetFACardReportGroupByBaseSQL(FAGroupBy, [Date], Calc, EmplID, Department, FAType, State)
                cmd.CommandText += "SELECT F.*, T.fCAPTION AS fTYPECAPTION FROM F LEFT OUTER JOIN FATYPES AS T WITH(#Lock#) " &
                                      "  ON F.fTYPE = T.fCODE ORDER BY F.fSTATE, F.fTYPE, F.fCALC DESC "
                Exit Select
            Case Else
                ' Per-asset fFIN* totals. AMT has one row per asset, holding its last and first
                ' amortization operation dated up to @RepDate and the summed depreciation. Joining
                ' AMT to every FACALCLIST row repeats those values, so MAX reads them once: three
                ' calc rows with fDEPSUM 100 give 100, where SUM would give 300. Only calc rows up
                ' to the last amortization operation are summed. fUSEFULLIFE comes from the calc
                ' row of the first amortization operation. Assets with no amortization by @RepDate
                ' drop out.
                Dim bookSums As String = " SELECT CALC.fINVNUMID, '1' AS fCALC " &
                                          ", SUM(CALC.fFINBALSUM) AS fTOTALBALCOST, MAX(AMT.fDEPSUM) AS fAMORTSUMM " &
                                          ", MAX(CALC2.fFINUSEFULLIFE) AS fUSEFULLIFE, SUM(CALC.fFINUSEFULLIFE) AS fUSEFULLIFEREM " &
                                          ", MAX(AMT.fMAXDATE) AS fLASTOPERDATE, SUM(CALC.fFINLIQSUM) AS fTOTALLIQSUMM " &
                                      " FROM FACALCLIST AS CALC WITH(#Lock#) " &
                                          "   INNER JOIN (  " &
                                          "              SELECT AMT.fINVNUMID, MAX(AMT.fOPID) AS fMAXOPID  " &
                                          "                   , MIN(AMT.fOPID) AS fMINOPID " &
                                          "                   , SUM(AMT.fFINDEPSUM) AS fDEPSUM " &
                                          "                   , MAX(OPER.fDATE) AS fMAXDATE " &
                                          "              FROM FAAMTLIST AS AMT WITH(#Lock#) " &
                                          "                INNER JOIN FAOPERATIONS AS OPER WITH(#Lock#) " &
                                          "                        ON OPER.fOPID = AMT.fOPID " &
                                          "              WHERE OPER.fDATE <= @RepDate " &
                                          "              GROUP BY AMT.fINVNUMID  " &
                                          "              ) AS AMT " &
                                       "           ON (CALC.fINVNUMID = AMT.fINVNUMID) " &
                                       "   INNER JOIN FACALCLIST AS CALC2 " &
                                       "           ON (CALC2.fOPID = AMT.fMINOPID AND CALC2.fINVNUMID = AMT.fINVNUMID) " &
                                          "WHERE CALC.fOPID <= AMT.fMAXOPID " & If(InvNumID = -1, "", " AND CALC.fINVNUMID = @InvNumID ") &
                                          " GROUP BY CALC.fINVNUMID "

                ' This mirrors bookSums using the fTAX* columns. Keep the column list and order
                ' identical so the UNION lines up.
                Dim taxSums As String = " SELECT CALC.fINVNUMID, '2' AS fCALC " &
                                            ", SUM(CALC.fTAXBALSUM) AS fTOTALBALCOST, MAX(AMT.fDEPSUM) AS fAMORTSUMM " &
                                            ", MAX(CALC2.fTAXUSEFULLIFE) AS fUSEFULLIFE, SUM(CALC.fTAXUSEFULLIFE) AS fUSEFULLIFEREM " &
                                            ", MAX(AMT.fMAXDATE) AS fLASTOPERDATE, SUM(CALC.fTAXLIQSUM) AS fTOTALLIQSUMM " &
                                      " FROM FACALCLIST AS CALC WITH(#Lock#) " &
                                            "   INNER JOIN (  " &
                                            "              SELECT AMT.fINVNUMID, MAX(AMT.fOPID) AS fMAXOPID  " &
                                            "                   , MIN(AMT.fOPID) AS fMINOPID " &
                                            "                   , SUM(AMT.fTAXDEPSUM) AS fDEPSUM " &
                                            "                   , MAX(OPER.fDATE) AS fMAXDATE " &
                                            "              FROM FAAMTLIST AS AMT WITH(#Lock#) " &
                                            "                INNER JOIN FAOPERATIONS AS OPER WITH(#Lock#) " &
                                            "                        ON OPER.fOPID = AMT.fOPID " &
                                            "              WHERE OPER.fDATE <= @RepDate " &
                                            "              GROUP BY AMT.fINVNUMID  " &
                                            "              ) AS AMT " &
                                         "           ON (CALC.fINVNUMID = AMT.fINVNUMID) " &
                                         "   INNER JOIN FACALCLIST AS CALC2 " &
                                         "           ON (CALC2.fOPID = AMT.fMINOPID AND CALC2.fINVNUMID = AMT.fINVNUMID) " &
                                            "WHERE CALC.fOPID <= AMT.fMAXOPID " & If(InvNumID = -1, "", " AND CALC.fINVNUMID = @InvNumID ") &
                                            " GROUP BY CALC.fINVNUMID "

                ' Opens the WITH clause. OPID1 is each asset's latest amortization operation dated
                ' up to @RepDate, with the '- AMT STR' list applied to OPER.fOP, and the main
                ' query reads department and responsible employee from it. OPID2 is the latest
                ' FACALCLIST operation among PUR, PIO, TMP, RIO and OFF, and its code and date
                ' become the state. The text ends by opening SUMMS, which the lines below fill and
                ' close.
                Dim opids As String = " WITH OPID1 AS (  " &
                                       "  SELECT AMT.fINVNUMID, MAX(OPER.fOPID) AS fMAXOPID  " &
                                       "  FROM FAAMTLIST AS AMT WITH(#Lock#) " &
                                       "  INNER JOIN FAOPERATIONS AS OPER WITH(#Lock#) " &
                                       "          ON (AMT.fOPID = OPER.fOPID) " &
                                       "  WHERE OPER.fDATE <= @RepDate " & If(InvNumID = -1, "", " AND AMT.fINVNUMID = @InvNumID ") &
                                       StringExtension.CreateListCondition("- AMT STR", "OPER.fOP", " ", True) &
                                       "  GROUP BY AMT.fINVNUMID ), OPID2 AS (  " &
                                       "  SELECT CALC.fINVNUMID, MAX(OPER.fOPID) AS fMAXOPID  " &
                                       "  FROM FACALCLIST AS CALC WITH(#Lock#) " &
                                       "  INNER JOIN FAOPERATIONS AS OPER WITH(#Lock#) " &
                                       "          ON (CALC.fOPID = OPER.fOPID) " &
                                       "  WHERE OPER.fDATE <= @RepDate " & If(InvNumID = -1, "", " AND CALC.fINVNUMID = @InvNumID ") &
                                       StringExtension.CreateListCondition("+ PUR PIO TMP RIO OFF", "OPER.fOP", " ", True) &
                                       "  GROUP BY CALC.fINVNUMID ), SUMMS AS ( "

                ' The book part always comes first and the tax part is joined with UNION. Each
                ' part carries its own fCALC of '1' or '2', so UNION never merges rows across the
                ' two; a Calc of '21' still yields book first.
                Dim sums As String = String.Empty
                If Calc.Contains("1") Then
                    sums = bookSums
                End If
                If Calc.Contains("2") Then
                    If Not String.IsNullOrWhiteSpace(sums) Then
                        sums = sums & "UNION " & taxSums
                    Else
                        sums = taxSums
                    End If
                End If

                ' Closes SUMMS, so the main SELECT follows directly after the CTE list.
                opids &= sums & ") "
                cmd.CommandText = opids

                ' The inner joins to OPID1, OPID2 and SUMMS keep only assets that have a
                ' qualifying operation in each by @RepDate. Employee and partner are left joins
                ' wrapped in IsNull, so the reader can call GetString on them without null checks.
                ' Each asset yields one row per calculation kind present in SUMMS.
                cmd.CommandText &= " SELECT INV.fCARD" &
                                   ", INV.fINVNUMID, INV.fINVNUMCODE, INV.fCAPTION" &
                                   ", INV.fTYPE, INV.fGROUP" &
                                   ", INV.fDATEIN" &
                                   ", INV.fMAKER, INV.fMAKEYEAR, INV.fSERIALNUM" &
                                   ", INV.fPASSPORT" &
                                    ", INV.fBRAND " &
                                   ", DOC.fEXPTYPE" &
                                   ", DOC.fINVN, DOC.fINVDATE" &
                                   ", INV.fPARTACC, DOC.fDOCNUM, DOC.fCOMMENT" &
                                   ", OPER.fDEPARTIN AS fDEPART " &
                                   ", IsNull(EMPL.fEMPLCODE, '') AS fEMPLCODE " &
                                   ", OPER2.fOP AS fSTATE " &
                                   ", OPER2.fDATE AS STATEDATE " &
                                   ", IsNull(PART.fPARTCODE, '') AS fPARTCODE" &
                                   ", IsNull(PART.fCAPTION, '') AS fPARTNAME " &
                                   ", SUMMS.fCALC, SUMMS.fTOTALBALCOST, SUMMS.fAMORTSUMM, SUMMS.fUSEFULLIFE, SUMMS.fUSEFULLIFEREM " &
                                   ", SUMMS.fLASTOPERDATE, SUMMS.fTOTALLIQSUMM " &
                                   " FROM FAINVNUM AS INV WITH(#Lock#) " &
                                       "       INNER JOIN DOCUMENTS AS DOC WITH(#Lock#) " &
                                       "               ON (INV.fBASE = DOC.fISN) " &
                                       "       INNER JOIN OPID1 " &
                                       "               ON (OPID1.fINVNUMID = INV.fINVNUMID) " &
                                       "       INNER JOIN FAOPERATIONS AS OPER WITH(#Lock#) " &
                                       "               ON (OPER.fOPID = OPID1.fMAXOPID) " &
                                       "       INNER JOIN OPID2 " &
                                       "               ON (INV.fINVNUMID = OPID2.fINVNUMID) " &
                                       "       INNER JOIN FAOPERATIONS AS OPER2 WITH(#Lock#) " &
                                       "               ON (OPER2.fOPID = OPID2.fMAXOPID) " &
                                       "       INNER JOIN SUMMS " &
                                       "               ON (INV.fINVNUMID = SUMMS.fINVNUMID) " &
                                       "  LEFT OUTER JOIN EMPLOYEES AS EMPL WITH(#Lock#) " &
                                       "               ON (EMPL.fEMPLID = OPER.fEMPLIDRESPIN) " &
                                       "  LEFT OUTER JOIN PARTNERS AS PART WITH(#Lock#) " &
                                       "               ON (DOC.fPARTID = PART.fPARTID) "

                ' The FATYPES join is added whenever InvNumID is 0 or less and a type is given.
                ' The condition that uses FT is added below only in the InvNumID = -1 branch.
                If InvNumID <= 0 AndAlso Not String.IsNullOrWhiteSpace(FAType) Then
                    cmd.CommandText &= "  INNER JOIN FATYPES AS FT WITH(#Lock#) " &
                                       "           ON (FT.fCODE = INV.fTYPE) "
                End If

                ' WHERE 1 = 1 lets each optional filter below begin with AND, whichever filters
                ' apply.
                cmd.CommandText &= " WHERE 1 = 1 "

                With cmd
                    If InvNumID <> -1 Then
                        cmd.CommandText &= " AND INV.fINVNUMID = @InvNumID "
                        .Parameters.Add("@InvNumID", SqlDbType.Int).Value = InvNumID
                    Else
                        If Not String.IsNullOrWhiteSpace(FAType) Then
                            ' The cache lookup checks that the code exists and supplies its path.
                            ' An unknown code stops the report with an ASException before any
                            ' query runs.
                            Dim FATypeRow As FATypesCacheRow = BOS.Cache.FATypes.GetFATypeByCode(FAType, True)
                            If FATypeRow Is Nothing Then
                                Throw New ASException(String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.FATypeCodeNotExist, FAType.Trim()))
                            End If
                            ' Matches the type itself or any type whose fPATH begins with its path
                            ' followed by '!'. For example, a path 'A!B' gives the pattern
                            ' 'A!B!%', which matches 'A!B!C' but not 'A!BC'.
                            cmd.CommandText &= " AND (FT.fCODE = @FAType OR FT.fPATH LIKE @Path) "
                            .Parameters.Add("@FAType", SqlDbType.NChar, 3).Value = FAType
                            .Parameters.Add("@Path", SqlDbType.NVarChar, 34).Value = FATypeRow.Path.Trim() & "!%"
                        End If
                    End If

                    ' Filters on the responsible employee of OPER, the operation taken from OPID1,
                    ' not on the state operation OPER2.
                    If EmplID <> -1 Then
                        cmd.CommandText &= " AND OPER.fEMPLIDRESPIN = @EmplID "
                        .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID
                    End If

                    If Not String.IsNullOrWhiteSpace(Department) Then
                        cmd.CommandText &= " AND OPER.fDEPARTIN = @Depart "
                        .Parameters.Add("@Depart", SqlDbType.NChar, 3).Value = Department
                    End If

                    ' '1' to '4' map to the same codes that ProcessDataReaderRow turns into
                    ' FAState1 to FAState4, and '2' covers both PIO and RIO. The test is applied
                    ' to OPER2, the latest state operation.
                    If Not String.IsNullOrWhiteSpace(State) Then
                        Dim str As String = "+ "
                        Select Case State.Trim()
                            Case "1"
                                str &= "PUR"
                            Case "2"
                                str &= "PIO RIO"
                            Case "3"
                                str &= "TMP"
                            Case "4"
                                str &= "OFF"
                        End Select
                        cmd.CommandText &= StringExtension.CreateListCondition(str, "OPER2.fOP", " ", True)
                    End If

                    ' Connection, timeout and ORDER BY are set after all filters, because ORDER BY
                    ' must close the text. @RepDate is always added because every CTE uses it.
                    .Connection = BOS.Connection
                    .CommandTimeout = BOS.ReportQueryTimeout
                    .CommandText &= " ORDER BY INV.fCARD, INV.fINVNUMCODE "
                    .Parameters.Add("@RepDate", SqlDbType.SmallDateTime).Value = [Date]
                End With
        End Select

        Return cmd
    End Function

    ''' <summary>
    ''' Column ordinals cached by BeforeFillRows. Each mode looks up only the columns it selects, so
    ''' ordinals belonging to other modes keep earlier or zero values and must not be read outside
    ''' their mode.
    ''' </summary>
    Private fCardOrdinal As Integer
    Private fInvNumIDOrdinal As Integer
    Private fInvNumCodeOrdinal As Integer
    Private fCaptionOrdinal As Integer
    Private fCalcOrdinal As Integer
    Private fTotalBalCostOrdinal As Integer
    Private fAmortSummOrdinal As Integer
    Private fUsefulLifeOrdinal As Integer
    Private fUsefulLifeRemOrdinal As Integer
    Private fTypeOrdinal As Integer
    Private fTypeCaptionOrdinal As Integer
    Private fFAGroupOrdinal As Integer
    Private fDepartOrdinal As Integer
    Private fEmplCodeOrdinal As Integer
    Private fStateOrdinal As Integer
    Private fStateDateOrdinal As Integer
    Private fDateInOrdinal As Integer
    Private fPartCodeOrdinal As Integer
    Private fPartNameOrdinal As Integer
    Private fPartAccOrdinal As Integer
    Private fDocNumOrdinal As Integer
    Private fMakerOrdinal As Integer
    Private fMakeYearOrdinal As Integer
    Private fSerialNumOrdinal As Integer
    Private fPassportOrdinal As Integer
    Private fBrandOrdinal As Integer
    Private fDescrOrdinal As Integer
    Private fExpTypeOrdinal As Integer
    Private fInvNOrdinal As Integer
    Private fInvDateOrdinal As Integer
    Private fLastOperDateOrdinal As Integer
    Private fTotalLiqSummOrdinal As Integer

    ''' <summary>
    ''' Lookups filled in the constructor. mFACalculations supplies the fCALC caption, and
    ''' mTaxInvExpForms supplies the export-type caption in extended detail rows.
    ''' </summary>
    Private mFACalculations As FACalculationsDataProvider
    Private mTaxInvExpForms As TaxInvExportFormsDataProvider
    Private mFAStates As FAStatesDataProvider

    ''' <summary>
    ''' GetOrdinal throws IndexOutOfRangeException when a name is absent. The names looked up for
    ''' each FAGroupBy value and for Extended must therefore match the columns MakeSQLCommand
    ''' selects for the same settings.
    ''' </summary>
    Protected Overrides Sub BeforeFillRows(reader As SqlClient.SqlDataReader)
        With reader
            ' fCALC, fTOTALBALCOST and fAMORTSUMM are the only columns present in every mode, as F
            ' and the detail SUMMS both expose them.
            fCalcOrdinal = .GetOrdinal("fCALC")
            fTotalBalCostOrdinal = .GetOrdinal("fTOTALBALCOST")
            fAmortSummOrdinal = .GetOrdinal("fAMORTSUMM")

            Select Case FAGroupBy
                Case "1"
                    fTypeOrdinal = .GetOrdinal("fTYPE")
                    fTypeCaptionOrdinal = .GetOrdinal("fTYPECAPTION")
                    Exit Select
                Case "2"
                    fStateOrdinal = .GetOrdinal("fSTATE")
                    Exit Select
                Case "3"
                    fStateOrdinal = .GetOrdinal("fSTATE")
                    fTypeOrdinal = .GetOrdinal("fTYPE")
                    fTypeCaptionOrdinal = .GetOrdinal("fTYPECAPTION")
                    Exit Select
                Case Else
                    fCardOrdinal = .GetOrdinal("fCARD")
                    fInvNumIDOrdinal = .GetOrdinal("fINVNUMID")
                    fInvNumCodeOrdinal = .GetOrdinal("fINVNUMCODE")
                    fCaptionOrdinal = .GetOrdinal("fCAPTION")
                    fTypeOrdinal = .GetOrdinal("fTYPE")
                    fFAGroupOrdinal = .GetOrdinal("fGROUP")
                    fDepartOrdinal = .GetOrdinal("fDEPART")
                    fEmplCodeOrdinal = .GetOrdinal("fEMPLCODE")
                    fStateOrdinal = .GetOrdinal("fSTATE")
                    fStateDateOrdinal = .GetOrdinal("STATEDATE")
                    fUsefulLifeOrdinal = .GetOrdinal("fUSEFULLIFE")
                    fUsefulLifeRemOrdinal = .GetOrdinal("fUSEFULLIFEREM")
                    ' The detail query selects these columns regardless of Extended, but they are
                    ' mapped only when Extended is set.
                    If Me.Extended Then
                        fDateInOrdinal = .GetOrdinal("fDATEIN")
                        fPartCodeOrdinal = .GetOrdinal("fPARTCODE")
                        fPartNameOrdinal = .GetOrdinal("fPARTNAME")
                        fPartAccOrdinal = .GetOrdinal("fPARTACC")
                        fDocNumOrdinal = .GetOrdinal("fDOCNUM")
                        fMakerOrdinal = .GetOrdinal("fMAKER")
                        fMakeYearOrdinal = .GetOrdinal("fMAKEYEAR")
                        fSerialNumOrdinal = .GetOrdinal("fSERIALNUM")
                        fPassportOrdinal = .GetOrdinal("fPASSPORT")
                        fBrandOrdinal = .GetOrdinal("fBRAND")
                        fDescrOrdinal = .GetOrdinal("fCOMMENT")
                        fExpTypeOrdinal = .GetOrdinal("fEXPTYPE")
                        fInvNOrdinal = .GetOrdinal("fINVN")
                        fInvDateOrdinal = .GetOrdinal("fINVDATE")
                        fLastOperDateOrdinal = .GetOrdinal("fLASTOPERDATE")
                        fTotalLiqSummOrdinal = .GetOrdinal("fTOTALLIQSUMM")
                    End If
                    Exit Select
            End Select
        End With
    End Sub

    ''' <summary>
    ''' Builds one DataRow from the current reader row and adds it. CurrentBalCost is derived rather
    ''' than read: a total balance cost of 1000 less 250 amortization gives 750.
    ''' </summary>
    Protected Overrides Sub ProcessDataReaderRow(reader As SqlClient.SqlDataReader)
        Dim rowData As New DataRow(Schema)

        With rowData
            .Calc = reader.GetString(fCalcOrdinal)
            .CalcCaption = mFACalculations.GetValueByKey(.Calc)
            .TotalBalCost = reader.GetDecimal(fTotalBalCostOrdinal)
            .AmortSumm = reader.GetDecimal(fAmortSummOrdinal)
            .CurrentBalCost = .TotalBalCost - .AmortSumm

            ' Grouped modes keep the raw state code in State and put its caption in State_GroupBy.
            ' A code outside the four cases leaves State_GroupBy blank.
            Select Case FAGroupBy
                Case "1"
                    .Type_GroupBy = reader.GetString(fTypeOrdinal)
                    ' FATypeRow backs ReferenceValue for sources starting with 'FAType'. In mode
                    ' '2' it is never set.
                    .FATypeRow = BOS.Cache.FATypes.GetFATypeByCode(.Type_GroupBy, False)
                    .Caption = reader.GetString(fTypeCaptionOrdinal)
                    Exit Select
                Case "2", "3"
                    .State = reader.GetString(fStateOrdinal)
                    Select Case .State
                        Case "PUR" : .State_GroupBy = Resources.Resources.FAState1
                        Case "PIO", "RIO" : .State_GroupBy = Resources.Resources.FAState2
                        Case "TMP" : .State_GroupBy = Resources.Resources.FAState3
                        Case "OFF" : .State_GroupBy = Resources.Resources.FAState4
                    End Select

                    If FAGroupBy = "3" Then
                        .Type_GroupBy = reader.GetString(fTypeOrdinal)
                        .FATypeRow = BOS.Cache.FATypes.GetFATypeByCode(.Type_GroupBy, False)
                        .Caption = reader.GetString(fTypeCaptionOrdinal)
                    End If
                    Exit Select
                ' Detail mode overwrites State with its caption, and an unknown code stays as the
                ' raw code. Only PIO and RIO rows get ExpDate, taken from the state operation's
                ' date when it is not null.
                Case Else
                    .Card = reader.GetString(fCardOrdinal)
                    .InvNumID = reader.GetInt32(fInvNumIDOrdinal)
                    .InvNumCode = reader.GetString(fInvNumCodeOrdinal)
                    .Caption = reader.GetString(fCaptionOrdinal)
                    .Type = reader.GetString(fTypeOrdinal)
                    .FATypeRow = BOS.Cache.FATypes.GetFATypeByCode(.Type, False)
                    .Department = reader.GetString(fDepartOrdinal)
                    ' FADepRow is the department cache row that ReferenceValue uses for sources
                    ' starting with 'FADep'. It is filled only in this branch.
                    .FADepRow = BOS.Cache.FADepartments.GetFADepartmentByCode(.Department, False, False)
                    .EmplCode = reader.GetString(fEmplCodeOrdinal)
                    .State = reader.GetString(fStateOrdinal)
                    Select Case .State
                        Case "PUR" : .State = Resources.Resources.FAState1
                        Case "PIO", "RIO" : If Not reader.IsDBNull(fStateDateOrdinal) Then .ExpDate = reader.GetDateTime(fStateDateOrdinal)
                            .State = Resources.Resources.FAState2
                        Case "TMP" : .State = Resources.Resources.FAState3
                        Case "OFF" : .State = Resources.Resources.FAState4
                    End Select
                    ' fUSEFULLIFE is read as Int16. fUSEFULLIFEREM is a SUM and is read as Int32,
                    ' then CShort throws OverflowException for values outside the Short range.
                    .UseFulLife = reader.GetInt16(fUsefulLifeOrdinal)
                    .UseFulLifeRem = CShort(reader.GetInt32(fUsefulLifeRemOrdinal))
                    If Me.Extended Then
                        .DateIn = reader.GetDateTime(fDateInOrdinal)
                        .PartCode = reader.GetString(fPartCodeOrdinal)
                        .PartName = reader.GetString(fPartNameOrdinal)
                        .PartAcc = reader.GetString(fPartAccOrdinal)
                        .DocNum = reader.GetString(fDocNumOrdinal)
                        .Maker = reader.GetString(fMakerOrdinal)
                        .MakeYear = reader.GetInt16(fMakeYearOrdinal)
                        .SerialNum = reader.GetString(fSerialNumOrdinal)
                        .Passport = reader.GetString(fPassportOrdinal)
                        .Brand = reader.GetString(fBrandOrdinal)
                        .Descr = reader.GetString(fDescrOrdinal)
                        ' The row stores the export type's caption from mTaxInvExpForms, not the
                        ' raw code.
                        .ExpType = mTaxInvExpForms.GetValueByKey(reader.GetString(fExpTypeOrdinal))
                        .InvN = reader.GetString(fInvNOrdinal)
                        ' Only the invoice date is null-checked. The other extended columns are
                        ' read as non-null.
                        If Not reader.IsDBNull(fInvDateOrdinal) Then .InvDate = reader.GetDateTime(fInvDateOrdinal)
                        .LastOperDate = reader.GetDateTime(fLastOperDateOrdinal)
                        .TotalLiqSumm = reader.GetDecimal(fTotalLiqSummOrdinal)
                    End If
                    Exit Select
            End Select
        End With

        AddRow(rowData)
    End Sub

    ''' <summary>
    ''' Runs only when FAGroupBy is blank, over all rows already added.
    ''' </summary>
    Protected Overrides Sub AfterFillRows(callback As RowProcessedCallback)
        If String.IsNullOrWhiteSpace(FAGroupBy) Then
            For Each Row As DataRow In Rows
                With Row
                    ' Accounts are filled when the provider's Calc filter, trimmed, is exactly
                    ' '1', not according to each row's own fCALC. The report date and asset id are
                    ' passed together with the row's three account fields.
                    If Calc.Trim() = "1" Then BOS.CS.FillFAAccounts([Date], Row.InvNumID, .BalAcc, .DepAcc, .ExpAcc)
                    If Extended Then
                        ' Remaining useful life is lowered by the months GetDepMonths returns for
                        ' the row's last operation date, asset and calculation kind, with zero as
                        ' the floor. For example, 10 remaining less 3 gives 7, and 10 less 12
                        ' gives 0.
                        Dim decreaseMonths As Short = BOS.CS.GetDepMonths(Row.LastOperDate, Row.InvNumID, Row.Calc)
                        If (Row.UseFulLifeRem - decreaseMonths) >= 0 Then
                            Row.UseFulLifeRem -= decreaseMonths
                        Else
                            Row.UseFulLifeRem = 0
                        End If
                    End If
                End With
            Next
        End If
    End Sub

    Private Function GetFACardReportGroupByBaseSQL(GroupBy As String, RepDate As Date, Calc As String, EmplID As Integer,
                                                   Department As String, Type As String, Optional State As String = "") As SqlClient.SqlCommand
        Dim cmd As New SqlClient.SqlCommand()

        ' ctgs1 and ctgs2 are the per-asset fFIN and fTAX totals. AMT has one row per asset, so
        ' MAX reads its repeated fDEPSUM once per asset before F sums across assets.
        Dim ctgs1 As String = " SELECT '1' AS fCALC, CALC.fINVNUMID " &
                                   ", SUM(CALC.fFINBALSUM) AS fBALSUM, MAX(AMT.fDEPSUM) AS fDEPSUM " &
                               " FROM FACALCLIST AS CALC WITH(#Lock#) " &
                                   "   INNER JOIN (  " &
                                   "              SELECT AMT.fINVNUMID, MAX(AMT.fOPID) AS fMAXOPID, SUM(AMT.fFINDEPSUM) AS fDEPSUM " &
                                   "              FROM FAAMTLIST AS AMT WITH(#Lock#) " &
                                   "                INNER JOIN FAOPERATIONS AS OPER WITH(#Lock#) " &
                                   "                        ON (OPER.fOPID = AMT.fOPID) " &
                                   "              WHERE OPER.fDATE <= @RepDate " &
                                   "              GROUP BY AMT.fINVNUMID  " &
                                   "              ) AS AMT " &
                                   "           ON (CALC.fINVNUMID = AMT.fINVNUMID) " &
                                   " WHERE CALC.fOPID <= AMT.fMAXOPID " &
                                   " GROUP BY CALC.fINVNUMID "

        Dim ctgs2 As String = " SELECT '2' AS fCALC, CALC.fINVNUMID " &
                                   ", SUM(CALC.fTAXBALSUM) AS fBALSUM, MAX(AMT.fDEPSUM) AS fDEPSUM " &
                               " FROM FACALCLIST AS CALC WITH(#Lock#) " &
                                   "   INNER JOIN (  " &
                                   "              SELECT AMT.fINVNUMID, MAX(AMT.fOPID) AS fMAXOPID, SUM(AMT.fTAXDEPSUM) AS fDEPSUM " &
                                   "              FROM FAAMTLIST AS AMT WITH(#Lock#) " &
                                   "                INNER JOIN FAOPERATIONS AS OPER WITH(#Lock#) " &
                                   "                        ON (OPER.fOPID = AMT.fOPID) " &
                                   "              WHERE OPER.fDATE <= @RepDate " &
                                   "              GROUP BY AMT.fINVNUMID  " &
                                   "              ) AS AMT " &
                                   "           ON (CALC.fINVNUMID = AMT.fINVNUMID) " &
                                   " WHERE CALC.fOPID <= AMT.fMAXOPID " &
                                   " GROUP BY CALC.fINVNUMID "

        ' "F" content
        cmd.CommandText = " WITH F AS ( " &
                          " SELECT SUMMS.fCALC, SUM(SUMMS.fBALSUM) AS fTOTALBALCOST, SUM(SUMMS.fDEPSUM) AS fAMORTSUMM "

        ' ctgs3 is the GROUP BY appended last, and its columns must match the extra columns added
        ' to F's select list here. GroupBy '3' falls into Case Else and gets both state and type.
        Dim ctgs3 As String
        Select Case GroupBy
            Case "1"
                cmd.CommandText &= ", INV.fTYPE "
                ctgs3 = " GROUP BY INV.fTYPE, SUMMS.fCALC "
                Exit Select
            Case "2"
                cmd.CommandText &= ", OPER2.fOP AS fSTATE "
                ctgs3 = " GROUP BY OPER2.fOP, SUMMS.fCALC "
                Exit Select
            Case Else
                cmd.CommandText &= ", OPER2.fOP AS fSTATE, INV.fTYPE "
                ctgs3 = " GROUP BY OPER2.fOP, INV.fTYPE, SUMMS.fCALC "
        End Select

        ' OPID1 and OPID2 repeat the latest-operation subqueries of the detail query. OPER
        ' supplies the employee and department filters, and OPER2 supplies the state code.
        cmd.CommandText &= " FROM FAINVNUM AS INV WITH(#Lock#) " &
                           "   INNER JOIN (  " &
                           "              SELECT AMT.fINVNUMID, MAX(OPER.fOPID) AS fMAXOPID  " &
                           "              FROM FAAMTLIST AS AMT WITH(#Lock#) " &
                           "                INNER JOIN FAOPERATIONS AS OPER WITH(#Lock#) " &
                           "                        ON (AMT.fOPID = OPER.fOPID)  " &
                           "              WHERE OPER.fDATE <= @RepDate " &
                           StringExtension.CreateListCondition("- AMT STR", "OPER.fOP", " ", True) &
                           "  GROUP BY AMT.fINVNUMID " &
                           "              ) AS OPID1 " &
                           "           ON (OPID1.fINVNUMID = INV.fINVNUMID) " &
                           "   INNER JOIN FAOPERATIONS AS OPER WITH(#Lock#) " &
                           "           ON (OPER.fOPID = OPID1.fMAXOPID) " &
                           "   INNER JOIN (  " &
                           "              SELECT CALC.fINVNUMID, MAX(OPER.fOPID) AS fMAXOPID  " &
                           "              FROM FACALCLIST AS CALC WITH(#Lock#) " &
                           "                INNER JOIN FAOPERATIONS AS OPER WITH(#Lock#) " &
                           "                        ON (CALC.fOPID = OPER.fOPID)  " &
                           "              WHERE OPER.fDATE <= @RepDate " &
                           StringExtension.CreateListCondition("+ PUR PIO TMP RIO OFF", "OPER.fOP", " ", True) &
                           "  GROUP BY CALC.fINVNUMID " &
                           "              ) AS OPID2 " &
                           "           ON (INV.fINVNUMID = OPID2.fINVNUMID) " &
                           " INNER JOIN FAOPERATIONS AS OPER2 WITH(#Lock#) " &
                           "         ON (OPER2.fOPID = OPID2.fMAXOPID) " &
                           " INNER JOIN ( "

        ' Only an exact '1' or '2' selects a single kind. Any other Calc, including blank or '12',
        ' unions both.
        Select Case Calc
            Case "1"
                cmd.CommandText &= ctgs1
                Exit Select
            Case "2"
                cmd.CommandText &= ctgs2
                Exit Select
            Case Else
                cmd.CommandText &= ctgs1 & " UNION " & ctgs2
                Exit Select
        End Select

        cmd.CommandText &= ") AS SUMMS " &
                           "  ON (INV.fINVNUMID = SUMMS.fINVNUMID) "

        ' The FATYPES join and the type condition below use the same test, so FT is joined exactly
        ' when it is referenced.
        If Not String.IsNullOrWhiteSpace(Type) Then
            cmd.CommandText &= "  INNER JOIN FATYPES AS FT WITH(#Lock#) " &
                               "           ON (FT.fCODE = INV.fTYPE) "
        End If

        cmd.CommandText &= " WHERE 1 = 1 "

        ' All filters go into F's WHERE clause, ahead of ctgs3, so they restrict assets before
        ' grouping.
        With cmd
            .Connection = BOS.Connection
            .CommandTimeout = BOS.ReportQueryTimeout

            If EmplID <> -1 Then
                cmd.CommandText &= " AND OPER.fEMPLIDRESPIN = @EmplID "
                .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID
            End If
            If Not String.IsNullOrWhiteSpace(Type) Then
                    Dim FATypeRow As FATypesCacheRow = BOS.Cache.FATypes.GetFATypeByCode(Type, True)
                    If FATypeRow Is Nothing Then
                        Throw New ASException(String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.FATypeCodeNotExist, Type.Trim()))
                    End If
                    cmd.CommandText &= " AND (FT.fCODE = @FAType OR FT.fPATH LIKE @Path) "
                    .Parameters.Add("@FAType", SqlDbType.NChar, 3).Value = Type
                    .Parameters.Add("@Path", SqlDbType.NVarChar, 34).Value = FATypeRow.Path.Trim() & "!%"
            End If

            If Not String.IsNullOrWhiteSpace(Department) Then
                cmd.CommandText &= " AND OPER.fDEPARTIN = @Depart "
                .Parameters.Add("@Depart", SqlDbType.NChar, 3).Value = Department
            End If

            ' Applies the same state-code mapping as the detail query, against OPER2.
            If Not String.IsNullOrWhiteSpace(State) Then
                Dim str As String = "+ "
                Select Case State.Trim()
                    Case "1"
                        str &= "PUR"
                    Case "2"
                        str &= "PIO RIO"
                    Case "3"
                        str &= "TMP"
                    Case "4"
                        str &= "OFF"
                End Select
                cmd.CommandText &= StringExtension.CreateListCondition(str, "OPER2.fOP", " ", True)
            End If

            ' GROUP BY and the closing parenthesis of F must come after every filter, because the
            ' caller's SELECT follows immediately.
            cmd.CommandText &= ctgs3 & ") "

            .Parameters.Add("@RepDate", SqlDbType.SmallDateTime).Value = RepDate
        End With

        Return cmd
    End Function

    ''' <summary>
    ''' One report row. Detail mode fills the per-asset fields, while grouped modes fill Calc, the
    ''' totals, the *_GroupBy fields and Caption. AfterFillRows later sets accounts and adjusts the
    ''' remaining life.
    ''' </summary>
    Public Class DataRow
        Inherits ExtendableRow

        Public Sub New(schema As ExtendableRowSchema)
            MyBase.New(schema)
        End Sub

        Property Card As String = ""
        Property InvNumID As Integer
        Property InvNumCode As String = ""
        Property State_GroupBy As String = ""
        Property Type_GroupBy As String = ""
        Property Caption As String = ""
        Property Calc As String = ""
        Property CalcCaption As String = ""
        Property TotalBalCost As Decimal = 0
        Property AmortSumm As Decimal = 0
        Property CurrentBalCost As Decimal = 0
        Property Type As String = ""
        Property Department As String = ""
        Property EmplCode As String = ""
        Property BalAcc As String = ""
        Property DepAcc As String = ""
        Property ExpAcc As String = ""
        Property State As String = ""
        ''' <summary>
        ''' Set only for PIO or RIO state rows whose state date is not null.
        ''' </summary>
        Property ExpDate As Date?
        Property UseFulLife As Short
        Property UseFulLifeRem As Short
        Property DateIn As Date
        Property PartCode As String = ""
        Property PartName As String = ""
        Property PartAcc As String = ""
        Property DocNum As String = ""
        Property Maker As String = ""
        Property MakeYear As Short
        Property SerialNum As String = ""
        Property Passport As String = ""
        Property Brand As String = ""
        Property Descr As String = ""
        Property ExpType As String = ""
        Property InvN As String = ""
        Property InvDate As Date?
        Property LastOperDate As Date
        Property TotalLiqSumm As Decimal = 0

        ''' <summary>
        ''' Cache rows attached to each row so ReferenceValue can resolve type and department
        ''' references. They stay null when the current mode does not look them up or the code is
        ''' not found.
        ''' </summary>
        Property FATypeRow As FATypesCacheRow
        Property FADepRow As FADepartmentsCacheRow

        ''' <summary>
        ''' Dispatches on the Source prefix and ignores Name. A Source starting with 'FAType' goes
        ''' to FATypeRow and one starting with 'FADep' goes to FADepRow, each receiving the full
        ''' Source. A missing row or any other prefix returns Nothing.
        ''' </summary>
        Public Overrides Function ReferenceValue(Name As String, Source As String) As Object
            If Source.StartsWith("FAType") Then
                If FATypeRow IsNot Nothing Then
                    Return FATypeRow.GetReferenceValue(Source)
                End If
            ElseIf Source.StartsWith("FADep") Then
                If FADepRow IsNot Nothing Then
                    Return FADepRow.GetReferenceValue(Source)
                End If
            End If

            Return Nothing
        End Function

    End Class
End Class

End Namespace
