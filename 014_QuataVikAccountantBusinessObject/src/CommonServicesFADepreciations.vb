' Reads fixed-asset calculation, depreciation and movement data for one inventory number from the
' FACALCLIST, FAOPERATIONS, FAAMTLIST, FAMOVELIST and FAINVNUM tables, and builds base queries
' over FAINVNUM for depreciation runs. The query methods each open their own SqlCommand on
' myBOS.Connection, bind their ids as parameters and read a single row, or two in GetDepMonths.
' Operations are ranked by fDATE, then fORDERNUM, then fOPINDEX, so the first and last lookups
' agree on one order. Cumulative sums are bounded by fOPID instead. The two MakeBaseSQL builders
' return a command whose text is only a WITH F AS (...) clause, so the caller has to append the
' statement that reads F before executing it.
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.Resources

Imports System.Data.SqlClient
Partial Public Class CommonServices
    Inherits CommonServicesBase
#Region "GetLastCalculatedDocument"
    ''' <summary>
    ''' Վերադարձնում է տվյալ հաշվեհամարի օբյեկտի վերջին հաշվարկի փաստաթղթի Գլոբալ նույնականացուցիչը
    ''' </summary>
    ''' <param name="InvNumID">Հաշվեհամարի նույնականացուցիչը</param>
    ''' <param name="isIncludeAMT"><c>true</c> Amortization դեպքերը ընդգրկելու դեպքում, <c>false</c>՝ առանց դրա</param>
    ''' <param name="docISN">Վերջին հաշվարկի փաստաթղթի Գլոբալ նույնականացուցիչը</param>
    ''' <param name="docDate">Փաստաթղթի ամսաթիվը</param>
    Private Sub GetFALastCalcDocumentByCalculationMethod(ByVal invNumID As Integer, ByVal calculationMethod As String, ByVal isIncludeAMT As Boolean, _
                                                         ByRef finTaxIsDepreciate As Boolean, ByRef docISN As Guid, ByRef docDate As DateTime)
        ' Picks the flag column pair for the calculation method. "2" uses the TAX columns, "3" the
        ' DEFINC columns, and any other value, including empty, the FIN columns. The chosen names
        ' come only from these fixed literals and are spliced into the SQL text below.
        Dim depCalculationField As String = ""
        Dim dataChangedField As String = ""

        Select Case calculationMethod
            Case "2" 'Ըստ հարկային
                depCalculationField = "fTAXISDEPRECIATE"
                dataChangedField = "fTAXISDATACHANGED"
            Case "3"
                depCalculationField = "fDEFINCISDEPRECIATE"
                dataChangedField = "fDEFINCISDATACHANGED"
            Case Else
                depCalculationField = "fFINISDEPRECIATE"
                dataChangedField = "fFINISDATACHANGED"
        End Select

        ' Guid.Empty marks that nothing was found, and it is checked after the reader closes to
        ' raise FAInvNumIDNotExist. finTaxIsDepreciate and docDate are only written when a row is
        ' found.
        docISN = Guid.Empty
        Using comm As New SqlCommand
            With comm
                .Connection = myBOS.Connection
                ' Takes the newest qualifying operation of the asset, ranked by date, then order
                ' number, then operation index, all descending. Two operations on the same date
                ' are told apart by fORDERNUM and then fOPINDEX.
                .CommandText = _
                " SELECT TOP(1) " + _
                "   OPER.fISN, OPER.fDATE , CALC." & depCalculationField & _
                " FROM FACALCLIST AS CALC " + _
                "   INNER JOIN FAOPERATIONS AS OPER " + _
                "           ON (OPER.fOPID = CALC.fOPID) "
                ' The DOCUMENTS join is added only together with the AMT filter below, because
                ' that filter reads DOC.fDOCTYPE. Being an inner join, it also drops operations
                ' whose fISN has no DOCUMENTS row.
                If Not isIncludeAMT Then
                    .CommandText &= _
                    "   INNER JOIN DOCUMENTS AS DOC " + _
                    "           ON (DOC.fISN = OPER.fISN) "
                End If
                ' A row qualifies when the chosen data-changed flag is 1 or the operation is
                ' 'STR'. When isIncludeAMT is False it must also pass the CreateListCondition test
                ' on OPER.fOP or belong to a document of type FAAMT_AmortisationDoc.
                .CommandText &= _
                " WHERE " + _
                "   CALC.fINVNUMID = @InvNumID AND " + _
                " (" + dataChangedField & " = 1 OR OPER.fOP = 'STR') " + _
                   If(isIncludeAMT, "", _
                      " AND (" + StringExtension.CreateListCondition("- AMT", "OPER.fOP", " ", False) + _
                               "   OR DOC.fDOCTYPE = " & DocumentType.FAAMT_AmortisationDoc & ") ") + _
                " ORDER BY OPER.fDATE DESC, OPER.fORDERNUM DESC, OPER.fOPINDEX DESC "
                .Parameters.Add("@InvNumID", SqlDbType.Int).Value = invNumID
                Using reader As SqlDataReader = .ExecuteReader
                    With reader
                        If reader.Read Then
                            ' The depreciate flag is read from the column chosen for the method,
                            ' so for method "2" this returns fTAXISDEPRECIATE despite the
                            ' parameter name.
                            finTaxIsDepreciate = .GetBoolean(.GetOrdinal(depCalculationField))
                            docISN = .GetGuid(.GetOrdinal("fISN"))
                            docDate = .GetDateTime(.GetOrdinal("fDATE"))
                        End If
                    End With
                End Using
            End With
        End Using
        If docISN = Guid.Empty Then
            Throw New ASException(String.Format(Resources.FAInvNumIDNotExist, invNumID.ToString))
        End If
    End Sub

    ''' <summary>
    ''' Վերադարձնում է տվյալ հաշվեհամարի օբյեկտի վիճակը փոխող վերջին օպերացիայի փաստաթղթի Գլոբալ նույնականացուցիչը
    ''' </summary>
    ''' <param name="InvNumID">Հաշվեհամարի նույնականացուցիչը</param>
    ''' <param name="DocISN">Վերջին հաշվարկի փաստաթղթի Գլոբալ նույնականացուցիչը</param>
    Public Sub GetFALastCalcDocumentWithChangeState(ByVal InvNumID As Integer, ByVal InvNumCode As String, ByRef DocISN As Guid)

        ' Returns the newest operation of the asset whose code passes the CreateListCondition test
        ' built from "+ PUR PIO TMP RIO". It uses the same date, order number and operation index
        ' ranking as the last-calculation lookup, and DocISN stays Guid.Empty until a row is read.
        DocISN = Guid.Empty
        Using comm As New SqlCommand
            With comm
                .Connection = myBOS.Connection
                .CommandText = _
                " SELECT TOP(1) " + _
                "   OPER.fISN " + _
                " FROM FACALCLIST AS CALC " + _
                "   INNER JOIN FAOPERATIONS AS OPER " + _
                "           ON (OPER.fOPID = CALC.fOPID) " + _
                " WHERE CALC.fINVNUMID = @InvNumID " + _
                StringExtension.CreateListCondition("+ PUR PIO TMP RIO", "OPER.fOP", " ", True) + _
                " ORDER BY OPER.fDATE DESC, OPER.fORDERNUM DESC, OPER.fOPINDEX DESC "
                .Parameters.Add("@InvNumID", SqlDbType.Int).Value = InvNumID
                Using reader As SqlDataReader = .ExecuteReader
                    With reader
                        If reader.Read Then
                            DocISN = .GetGuid(.GetOrdinal("fISN"))
                        End If
                    End With
                End Using
            End With
        End Using
        ' The error names the inventory code when one is given, and falls back to the numeric id
        ' when InvNumCode is empty or whitespace.
        If DocISN = Guid.Empty Then
            If String.IsNullOrWhiteSpace(InvNumCode) Then
                Throw New ASException(String.Format(Resources.FAInvNumIDNotExist, InvNumID.ToString))
            Else
                Throw New ASException(String.Format(Resources.FAInvNumNotExist, InvNumCode.Trim))
            End If
        End If
    End Sub
#End Region
    ''' <summary>
    ''' With the default OpID of -1, returns fFINUSEFULLIFE from the asset's FACALCLIST row with the
    ''' lowest fOPID. With an OpID, it instead sums fFINUSEFULLIFE over calc rows of operations
    ''' before that OpID whose code passes the list test built from "+ PUR STR RVL REC PRT". Returns
    ''' 0 when no row is read.
    ''' </summary>
    Public Function GetFAInitUseFulLife(ByVal InvNumID As Integer, Optional OpID As Long = -1) As Int16

        Dim InitUseFulLife As Int16 = Nothing
        Using comm As New SqlCommand
            With comm
                .Connection = myBOS.Connection
                If OpID = -1 Then
                    .CommandText = _
                    " SELECT TOP(1) fFINUSEFULLIFE " + _
                    " FROM FACALCLIST " + _
                    " WHERE fINVNUMID = @InvNumID " + _
                    " ORDER BY fOPID "
                Else
                    .CommandText = _
                    " SELECT SUM(fFINUSEFULLIFE) AS fFINUSEFULLIFE " + _
                    " FROM FACALCLIST AS CALC " + _
                    "   INNER JOIN FAOPERATIONS AS OPER " + _
                    "           ON (CALC.fOPID = OPER.fOPID) " + _
                    " WHERE OPER.fOPID < @OpID AND CALC.fINVNUMID = @InvNumID " + _
                    StringExtension.CreateListCondition("+ PUR STR RVL REC PRT", "OPER.fOP", " ", True)

                    ' @OpID is added only for the summing query, since only that text references
                    ' it.
                    .Parameters.Add("@OpID", SqlDbType.BigInt).Value = OpID
                End If
                .Parameters.Add("@InvNumID", SqlDbType.Int).Value = InvNumID
                Using reader As SqlDataReader = .ExecuteReader
                    With reader
                        If reader.Read Then
                            If OpID = -1 Then
                                ' The plain column is read as Int16. SQL Server returns SUM over a
                                ' smallint column as int, hence GetInt32 in the other branch.
                                InitUseFulLife = .GetInt16(.GetOrdinal("fFINUSEFULLIFE"))
                            Else
                                InitUseFulLife = .GetInt32(.GetOrdinal("fFINUSEFULLIFE"))
                            End If
                        End If
                    End With
                End Using
            End With
        End Using
        Return InitUseFulLife
    End Function

    ''' <summary>
    ''' Sums fFINDEPSUM over the asset's FAAMTLIST rows up to and including OpID. IsNull makes the
    ''' aggregate row return 0 when nothing matches. Example: rows with fOPID 5, 8 and 12 and OpID 8
    ''' add up the first two.
    ''' </summary>
    Public Sub GetFinDepreciationSummsUptoOpID(ByVal InvNumID As Integer, ByVal OpID As Long, ByRef FinDepSum As Decimal)

        FinDepSum = Nothing
        Using comm As New SqlCommand
            With comm
                .Connection = myBOS.Connection
                .CommandText = _
                " SELECT IsNull(Sum(fFINDEPSUM), 0) AS FINDEPSUM " + _
                " FROM FAAMTLIST " + _
                " WHERE fINVNUMID = @InvNumID AND fOPID <= @OpID "
                .Parameters.Add("@InvNumID", SqlDbType.Int).Value = InvNumID
                .Parameters.Add("@OpID", SqlDbType.BigInt).Value = OpID

                Using reader As SqlDataReader = .ExecuteReader
                    With reader
                        If reader.Read Then
                            FinDepSum = .GetDecimal(.GetOrdinal("FINDEPSUM"))
                        End If
                    End With
                End Using
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Same pattern as the financial variant but over fTAXDEPSUM: it includes the row at OpID
    ''' itself and gives 0 when nothing matches.
    ''' </summary>
    Public Sub GetTaxDepreciationSummsUptoOpID(ByVal InvNumID As Integer, ByVal OpID As Long, ByRef TaxDepSum As Decimal)

        TaxDepSum = Nothing
        Using comm As New SqlCommand
            With comm
                .Connection = myBOS.Connection
                .CommandText = _
                " SELECT IsNull(Sum(fTAXDEPSUM), 0) AS TAXDEPSUM " + _
                " FROM FAAMTLIST " + _
                " WHERE fINVNUMID = @InvNumID AND fOPID <= @OpID "
                .Parameters.Add("@InvNumID", SqlDbType.Int).Value = InvNumID
                .Parameters.Add("@OpID", SqlDbType.BigInt).Value = OpID

                Using reader As SqlDataReader = .ExecuteReader
                    With reader
                        If reader.Read Then
                            TaxDepSum = .GetDecimal(.GetOrdinal("TAXDEPSUM"))
                        End If
                    End With
                End Using
            End With
        End Using

    End Sub

    ''' <summary>
    ''' Same pattern over fDEFINCDEPSUM. defIncDepSum starts at 0 and keeps that value if no row is
    ''' read.
    ''' </summary>
    Public Sub GetDefIncDepreciationSummsUptoOpID(ByVal invNumID As Integer, ByVal opID As Long, ByRef defIncDepSum As Decimal)
        defIncDepSum = 0
        Using comm As New SqlCommand
            With comm
                .Connection = myBOS.Connection
                .CommandText = _
                " SELECT IsNull(Sum(fDEFINCDEPSUM), 0) AS DEFINCDEPSUM " + _
                " FROM FAAMTLIST " + _
                " WHERE fINVNUMID = @InvNumID AND fOPID <= @OpID "
                .Parameters.Add("@InvNumID", SqlDbType.Int).Value = invNumID
                .Parameters.Add("@OpID", SqlDbType.BigInt).Value = opID

                Using reader As SqlDataReader = .ExecuteReader
                    With reader
                        If reader.Read Then
                            defIncDepSum = .GetDecimal(.GetOrdinal("DEFINCDEPSUM"))
                        End If
                    End With
                End Using
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Reads the financial and tax sums in one query, with the same fOPID &lt;= OpID bound as the
    ''' single-sum methods. defIncDepSum is only reset to 0 here; GetDefIncDepreciationSummsUptoOpID
    ''' is what fills that sum.
    ''' </summary>
    Public Sub GetDepreciationSummsUptoOpID(ByVal InvNumID As Integer, ByVal OpID As Long, ByRef finDepSum As Decimal, _
                                            ByRef taxDepSum As Decimal, ByRef defIncDepSum As Decimal)

        finDepSum = Nothing : taxDepSum = Nothing : defIncDepSum = Nothing
        Using comm As New SqlCommand
            With comm
                .Connection = myBOS.Connection
                .CommandText = _
                " SELECT IsNull(Sum(fFINDEPSUM), 0) AS FINDEPSUM " + _
                "       , IsNull(Sum(fTAXDEPSUM), 0) AS TAXDEPSUM "
                .CommandText &= " FROM FAAMTLIST " + _
                " WHERE fINVNUMID = @InvNumID AND fOPID <= @OpID "
                .Parameters.Add("@InvNumID", SqlDbType.Int).Value = InvNumID
                .Parameters.Add("@OpID", SqlDbType.BigInt).Value = OpID

                Using reader As SqlDataReader = .ExecuteReader
                    With reader
                        If reader.Read Then
                            finDepSum = .GetDecimal(.GetOrdinal("FINDEPSUM"))
                            taxDepSum = .GetDecimal(.GetOrdinal("TAXDEPSUM"))
                        End If
                    End With
                End Using
            End With
        End Using

    End Sub


    ''' <summary>
    ''' Returns the highest fOPID among the document's FAOPERATIONS rows. InvalidDocISN is raised
    ''' when the reader yields no row.
    ''' </summary>
    Public Function GetMaxOpIDByDocGuid(ByVal DocGUID As Guid) As Long

        Using comm As New SqlCommand
            With comm
                .Connection = myBOS.Connection
                .CommandText = _
                " SELECT MAX(fOPID) AS OPID " + _
                " FROM FAOPERATIONS " + _
                " WHERE fISN = @ISN "
                .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = DocGUID
                Using reader As SqlDataReader = .ExecuteReader
                    With reader
                        If reader.Read Then
                            Return .GetInt64(.GetOrdinal("OPID"))
                        Else
                            Throw New ASException(Core.Resources.InvalidDocISN)
                        End If
                    End With
                End Using
            End With
        End Using

    End Function

    ''' <summary>
    ''' Adds the asset's FACALCLIST sums of balance, liquidation and useful-life columns to
    ''' InvNumLastState and returns that same object. Rows before OpID are summed, or up to and
    ''' including OpID when IsIncludeOPId is True. When no state is passed, GetFAInvNumLastState
    ''' supplies the starting values.
    ''' </summary>
    Public Function GetCalcSummsUpToByOpID(ByVal InvNumID As Integer, ByVal InvNumLastState As FAInvNumState, _
                                              ByVal OpID As Long, Optional ByVal IsIncludeOPId As Boolean = False) As FAInvNumState
        If InvNumLastState Is Nothing Then
            InvNumLastState = GetFAInvNumLastState(InvNumID)
        End If

        Using comm As New SqlCommand
            With comm
                .Connection = myBOS.Connection
                ' The useful-life sums are cast to smallint so they can be read with GetInt16 and
                ' added to the remainder fields. IsNull turns an empty range into zeros.
                .CommandText = _
                " SELECT  " + _
                "   IsNull(Sum(fFINBALSUM), 0) AS FINBALSUM " + _
                " , IsNull(Sum(fFINLIQSUM), 0) AS FINLIQSUM " + _
                " , IsNull(Sum(fTAXBALSUM), 0) AS TAXBALSUM " + _
                " , IsNull(Sum(fTAXLIQSUM), 0) AS TAXLIQSUM " + _
                " , cast(IsNull(Sum(fFINUSEFULLIFE), 0) AS smallint) AS FINUSEFULLIFE " + _
                " , cast(IsNull(Sum(fTAXUSEFULLIFE), 0) AS smallint) AS TAXUSEFULLIFE "
                .CommandText &= " FROM FACALCLIST " + _
                " WHERE fINVNUMID = @InvNumID AND fOPID <" + If(IsIncludeOPId, "=", "") + " @OpID "
                .Parameters.Add("@InvNumID", SqlDbType.Int).Value = InvNumID
                .Parameters.Add("@OpID", SqlDbType.BigInt).Value = OpID

                Using reader As SqlDataReader = .ExecuteReader
                    With reader
                        If reader.Read Then
                            With InvNumLastState
                                .FinUslLifeRem += reader.GetInt16(reader.GetOrdinal("FINUSEFULLIFE"))
                                .TaxUslLifeRem += reader.GetInt16(reader.GetOrdinal("TAXUSEFULLIFE"))
                                .FinBalRem += reader.GetDecimal(reader.GetOrdinal("FINBALSUM"))
                                .TaxBalRem += reader.GetDecimal(reader.GetOrdinal("TAXBALSUM"))
                                .FinLiqRem += reader.GetDecimal(reader.GetOrdinal("FINLIQSUM"))
                                .TaxLiqRem += reader.GetDecimal(reader.GetOrdinal("TAXLIQSUM"))
                            End With
                        End If
                    End With
                End Using
            End With
        End Using
        Return InvNumLastState
    End Function

    ''' <summary>
    ''' Maps a document type to a state code. Purchase-putting, putting-into-operation and
    ''' return-in-operation give "2", purchase gives "1", temporary demounting "3" and write-off
    ''' "4". Any other type returns strOldState unchanged, so callers can pass every document
    ''' through it.
    ''' </summary>
    Public Function CalculateStateByDocType(ByVal DocType As DocumentType, ByVal strOldState As String) As String
        Select Case DocType
            Case DocumentType.FAPPP_PurchasePuttingDoc, DocumentType.FAPIO_PuttingIntoOperationDoc, DocumentType.FARIO_ReturnInOperationDoc : Return "2"
            Case DocumentType.FAPUR_PurchaseDoc : Return "1"
            Case DocumentType.FATMP_TemporaryDemountingDoc : Return "3"
            Case DocumentType.FAOFF_WriteOffDoc : Return "4"
        End Select
        Return strOldState
    End Function

    ''' <summary>
    ''' Վերադարձնում է տվյալ հաշվեհամարի օբյեկտի առաջին հաշվարկն արտացոլող փաստաթուղթը
    ''' </summary>
    ''' <param name="InvNumID">Հաշվեհամարի նույնականացուցիչը</param>
    Public Function GetFAFirstCalcDocument(ByVal InvNumID As Integer) As Document
        ' Uses the ascending form of the date, order number and operation index ranking to find
        ' the asset's earliest calculation operation, then loads its document through
        ' LoadDocument. FAInvNumIDNotExist is raised when the asset has no FACALCLIST rows.
        Dim DocISN As Guid = Guid.Empty
        Using comm As New SqlCommand
            With comm
                .Connection = myBOS.Connection
                .CommandText = _
                " SELECT TOP(1) " + _
                "   OPER.fISN " + _
                " FROM FACALCLIST AS CALC " + _
                "   INNER JOIN FAOPERATIONS AS OPER " + _
                "           ON (OPER.fOPID = CALC.fOPID) " + _
                " WHERE CALC.fINVNUMID = @InvNumID " + _
                " ORDER BY OPER.fDATE, OPER.fORDERNUM, OPER.fOPINDEX "
                .Parameters.Add("@InvNumID", SqlDbType.Int).Value = InvNumID
                Using reader As SqlDataReader = .ExecuteReader
                    With reader
                        If reader.Read Then
                            DocISN = .GetGuid(.GetOrdinal("fISN"))
                        End If
                    End With
                End Using
            End With
        End Using
        If DocISN = Guid.Empty Then
            Throw New ASException(String.Format(Resources.FAInvNumIDNotExist, InvNumID.ToString))
        Else
            Return LoadDocument(DocISN, False)
        End If
    End Function

    ''' <summary>
    ''' Splits the inclusive range StartDate..EndDate into days left in the start month, whole
    ''' months in between and days elapsed in the end month. Same month, day 5 to day 20, gives 16,
    ''' 0, 0. Day 15 of a 31-day month to day 10 three months later gives 17, 2, 10.
    ''' </summary>
    Private Sub GetPeriodDivision(ByVal StartDate As Date, ByVal EndDate As Date, ByRef DaysOfStartDateMonth As Integer, ByRef FullMonthesBetweenPeriod As Int16, ByRef DaysOfEndDateMonth As Integer)
        If (Year(EndDate) = Year(StartDate)) AndAlso (Month(EndDate) = Month(StartDate)) Then
            DaysOfStartDateMonth = DateDiff("d", StartDate, EndDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) + 1
            FullMonthesBetweenPeriod = 0
            DaysOfEndDateMonth = 0
        Else
            ' Stepping forward a month and back by that month's day number lands on the start
            ' month's last day. For a start on day 31 with a shorter next month, DateAdd clamps to
            ' that month's last day, and subtracting its day count still lands on day 31, giving 1
            ' day.
            Dim NextMonthOfStart As Date = DateAdd("m", 1, StartDate)
            DaysOfStartDateMonth = DateDiff("d", StartDate, DateAdd("d", -Day(NextMonthOfStart), NextMonthOfStart), FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) + 1
            ' Counts whole months from the first of the month after the start to the first of the
            ' end month, so neither partial month is counted.
            FullMonthesBetweenPeriod = DateDiff("m", DateSerial(Year(NextMonthOfStart), Month(NextMonthOfStart), 1), DateSerial(Year(EndDate), Month(EndDate), 1), FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
            DaysOfEndDateMonth = Day(EndDate)
        End If
    End Sub

    ''' <summary>
    ''' DateSerial rolls month 13 over into January of the next year. The day before the first of
    ''' the following month is therefore always the last day of dDate's month, e.g. 31 for December
    ''' and 28 or 29 for February.
    ''' </summary>
    Private Function DayCountInMonth(ByVal dDate As Date) As Integer
        Dim TmpDate As Date = DateAdd("d", -1, DateSerial(Year(dDate), Month(dDate) + 1, 1))
        Return Day(TmpDate)
    End Function

    ''' <summary>
    ''' Fills the balance, depreciation and expense account codes from the asset's FAMOVELIST row
    ''' with the highest fOPID among operations dated on or before RepDate. The ranking is by
    ''' operation id, not by date. When no row matches, the ByRef arguments keep whatever the caller
    ''' passed in.
    ''' </summary>
    Public Sub FillFAAccounts(ByVal RepDate As Date, ByVal InvNumID As Integer, _
                                ByRef BalAcc As String, ByRef DepAcc As String, ByRef ExpAcc As String)

        Using comm As New SqlCommand
            With comm
                .Connection = myBOS.Connection
                .CommandText = _
                " SELECT TOP(1) fBALACC, fDEPACC, fEXPACC " + _
                " FROM FAMOVELIST AS MOV " + _
                "   INNER JOIN FAOPERATIONS AS OPER " + _
                "           ON (OPER.fOPID = MOV.fOPID) " + _
                " WHERE OPER.fDATE <= @RepDate AND MOV.fINVNUMID = @InvNumID " + _
                " ORDER BY MOV.fOPID DESC "
                .Parameters.Add("@RepDate", SqlDbType.SmallDateTime).Value = RepDate
                .Parameters.Add("@InvNumID", SqlDbType.Int).Value = InvNumID
                Using reader As SqlDataReader = .ExecuteReader
                    With reader
                        If reader.Read Then
                            BalAcc = .GetString(.GetOrdinal("fBALACC"))
                            DepAcc = .GetString(.GetOrdinal("fDEPACC"))
                            ExpAcc = .GetString(.GetOrdinal("fEXPACC"))
                        End If
                    End With
                End Using
            End With
        End Using

    End Sub

    ''' <summary>
    ''' Վերադարձնում է չուշացնելու ամիսների քանակը
    ''' </summary>
    ''' <param name="LastOperDate">Գործողության ամսաթիվ</param>
    ''' <param name="InvNumID">Հաշվեհամարի նույնականացուցիչը</param>
    ''' <param name="Calc">Հաշվարկի տեսակ</param>
    ''' <returns>Չուշացնելու ամիսների քանակը</returns>
    Public Function GetDepMonths(ByVal LastOperDate As Date, ByVal InvNumID As Integer, ByVal Calc As String) As Int16
        ' Looks at up to the two newest operations of the asset on or before LastOperDate. Calc
        ' "1" tests fFINISDEPRECIATE and "2" tests fTAXISDEPRECIATE; any other Calc always ends in
        ' 0.
        Using comm As New SqlCommand
            With comm
                .Connection = myBOS.Connection
                .CommandText = _
                " SELECT TOP(2) OPER.fDATE, OPER.fOP, CALC.fFINISDEPRECIATE, CALC.fTAXISDEPRECIATE " + _
                " FROM FACALCLIST AS CALC " + _
                "   INNER JOIN FAOPERATIONS AS OPER " + _
                "           ON (CALC.fOPID = OPER.fOPID) " + _
                " WHERE OPER.fDATE <= @LastOperDate AND CALC.fINVNUMID = @InvNumID " + _
                " ORDER BY OPER.fDATE DESC, OPER.fORDERNUM DESC "
                .Parameters.Add("@LastOperDate", SqlDbType.SmallDateTime).Value = LastOperDate
                .Parameters.Add("@InvNumID", SqlDbType.Int).Value = InvNumID
                Using reader As SqlDataReader = .ExecuteReader
                    With reader
                        If reader.Read Then
                            ' AndAlso binds tighter than OrElse, so this reads as (Calc "1" and
                            ' the financial flag) or (Calc "2" and the tax flag).
                            If (Calc = "1" AndAlso .GetBoolean(.GetOrdinal("fFINISDEPRECIATE")) OrElse _
                               Calc = "2" AndAlso .GetBoolean(.GetOrdinal("fTAXISDEPRECIATE"))) Then
                                ' DateDiff with "m" counts month boundaries crossed, not whole
                                ' months. An operation on day 28 of one month and LastOperDate on
                                ' day 2 of the next give 1.
                                Return DateDiff("m", .GetDateTime(.GetOrdinal("fDATE")), LastOperDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                            End If
                            ' The second-newest row is consulted only when the newest operation is
                            ' 'PUR' and its flag is off, using the same flag test. Otherwise the
                            ' result is 0.
                            If .GetString(.GetOrdinal("fOP")) = "PUR" AndAlso reader.Read Then
                                If (Calc = "1" AndAlso .GetBoolean(.GetOrdinal("fFINISDEPRECIATE")) OrElse _
                                   Calc = "2" AndAlso .GetBoolean(.GetOrdinal("fTAXISDEPRECIATE"))) Then
                                    Return DateDiff("m", .GetDateTime(.GetOrdinal("fDATE")), LastOperDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                                End If
                            End If
                        End If
                    End With
                End Using
            End With
        End Using
        Return 0
    End Function

    ''' <summary>
    ''' IF EXISTS turns the lookup into a single 1 or 0, which ExecuteScalar returns and CShort
    ''' converts for the comparison.
    ''' </summary>
    Public Function FAInvNumExists(ByVal InvNumCode As String) As Boolean
        Using comm As New SqlCommand
            With comm
                .Connection = myBOS.Connection
                .CommandText = _
                " IF EXISTS(SELECT * FROM FAINVNUM " + _
                " WHERE fINVNUMCODE = @InvNumCode ) " + _
                " SELECT 1 ELSE SELECT 0 "
                .Parameters.Add("@InvNumCode", SqlDbType.NVarChar, 12).Value = InvNumCode
                Return (CShort(.ExecuteScalar) > 0)
            End With
        End Using
    End Function

    ''' <summary>
    ''' Builds a WITH F AS (...) command over FAINVNUM with one SELECT for each of "1" and "2" that
    ''' Calc contains, each row tagged with its Calc value. An InvNumID other than -1 filters by id
    ''' and takes precedence over FAType; otherwise a non-empty FAType filters by type code or path.
    ''' The command is returned unexecuted and undisposed, so the caller owns it and must append the
    ''' statement that reads F.
    ''' </summary>
    Friend Function MakeBaseSQL(ByVal Calc As String, ByVal FAType As String, ByVal InvNumID As Integer) As SqlCommand
        Dim strCon As String = ""
        Dim strQuery As String = ""
        Dim SqlSelect As String = " SELECT INV.* "
        Dim strUnion As String = String.Empty

        Dim comm As New SqlCommand
            With comm
                FAType = FAType.Trim
                If Not String.IsNullOrWhiteSpace(FAType) OrElse InvNumID <> -1 Then
                    If InvNumID <> -1 Then
                        strCon = " WHERE fINVNUMID = @InvNumID "
                        .Parameters.Add("@InvNumID", SqlDbType.Int).Value = InvNumID
                    ElseIf Not String.IsNullOrWhiteSpace(FAType) Then
                        ' An unknown type code throws FATypeCodeNotExist before either type
                        ' parameter is bound.
                        Dim FAT As Directories.FATypesCacheRow = myBOS.Cache.FATypes.GetFATypeByCode(FAType, True)
                        If FAT Is Nothing Then
                            Throw New ASException(String.Format(Resources.FATypeCodeNotExist, FAType.Trim))
                        Else
                            strCon &= " WHERE (FT.fCODE = @FAType OR FT.fPATH LIKE @Path) "
                        End If
                        .Parameters.Add("@FAType", SqlDbType.NChar, 3).Value = FAType
                        ' @FAType matches the type itself, and the path pattern matches types
                        ' whose fPATH begins with this type's path followed by '!'.
                        .Parameters.Add("@Path", SqlDbType.NVarChar, 34).Value = FAT.Path.Trim & "!%"
                    End If
                End If

                strQuery = " WITH " & "F" & " AS ("

                If Calc.Contains("1") Then
                    strQuery &= SqlSelect & ", '1' AS Calc " & _
                    " FROM FAINVNUM AS INV "
                    ' FATYPES is joined only when the FAType condition is in use, since only that
                    ' WHERE clause references the FT alias.
                    If InvNumID <= 0 AndAlso Not String.IsNullOrWhiteSpace(FAType) Then
                        strQuery &= _
                        "   INNER JOIN FATYPES AS FT " + _
                        "    ON (FT.fCODE = INV.fTYPE) "
                    End If
                    strQuery &= strCon
                    ' strUnion stays empty until the first SELECT is written, so the second SELECT
                    ' gets a UNION prefix only when it follows another. The Calc column differs
                    ' between the two, so UNION keeps a row for each. Calc "12" with three
                    ' matching assets yields six rows in F.
                    strUnion = "UNION" & vbCrLf
                End If

                If Calc.Contains("2") Then
                    strQuery &= vbCrLf & strUnion & SqlSelect & ", '2' AS Calc " & _
                    " FROM FAINVNUM AS INV "
                    If InvNumID <= 0 AndAlso Not String.IsNullOrWhiteSpace(FAType) Then
                        strQuery &= _
                        "   INNER JOIN FATYPES AS FT " + _
                        "    ON (FT.fCODE = INV.fTYPE) "
                    End If
                    strQuery &= strCon
                    strUnion = "UNION" & vbCrLf
                End If

                strQuery &= ")"
                .Connection = myBOS.Connection
                .CommandText = strQuery

            End With

            Return comm
    End Function

    ''' <summary>
    ''' Builds the WITH F AS (...) clause for a depreciation run over FAINVNUM, adding the type's
    ''' fFAGROUP to each row. Calc "1" or "2" gives one tagged SELECT. Any other value gives both,
    ''' joined by UNION with the same join and filter.
    ''' </summary>
    Friend Function MakeBaseSQLForNewDepCalc(ByVal Calc As String, ByVal FAType As String, ByVal FAGroup As String, ByVal InvNumID As Integer) As SqlCommand
        Dim strCon As String = ""
        Dim strQuery As String = ""
        Dim SqlSelect As String = " SELECT  FAINVNUM.*, T.fFAGROUP AS fFAGROUP "
        Dim join As String = ""

        ' FATYPES is joined as T only when a group is requested.
        If Not String.IsNullOrWhiteSpace(FAGroup) Then
            join = " INNER JOIN FATYPES AS T ON fTYPE = T.fCODE "
        End If

        Using comm As New SqlCommand
            With comm
                FAType = FAType.Trim
                ' An InvNumID other than -1 wins over FAType. Either filter is then narrowed to
                ' the requested fFAGROUP, or to assets with a non-empty group when none is given.
                ' With neither id nor type, only the group condition applies.
                If Not String.IsNullOrWhiteSpace(FAType) OrElse InvNumID <> -1 Then
                    If InvNumID <> -1 Then
                        strCon = " WHERE fINVNUMID = @InvNumID "
                        .Parameters.Add("@InvNumID", SqlDbType.Int).Value = InvNumID
                    ElseIf Not String.IsNullOrWhiteSpace(FAType) Then
                        strCon = " WHERE fTYPE = @FAType "
                        .Parameters.Add("@FAType", SqlDbType.NChar, 3).Value = FAType
                    End If
                    If Not String.IsNullOrWhiteSpace(FAGroup) Then
                        strCon &= " AND fFAGROUP = @FAGroup "
                        .Parameters.Add("@FAGroup", SqlDbType.NChar, 2).Value = FAGroup
                    Else
                        strCon &= " AND fFAGROUP <> '' "
                    End If
                ElseIf Not String.IsNullOrWhiteSpace(FAGroup) Then
                    strCon = " WHERE fFAGROUP = @FAGroup "
                    .Parameters.Add("@FAGroup", SqlDbType.NChar, 2).Value = FAGroup
                Else
                    strCon = " WHERE fFAGROUP <> '' "
                End If

                ' Unlike MakeBaseSQL, the SELECT list is written once up front, and each branch
                ' closes the CTE parenthesis itself.
                strQuery = " WITH " & "F" & " AS (" & SqlSelect

                If Calc = "1" Then
                    strQuery &= ", '1' AS Calc " & _
                    " FROM FAINVNUM " & join & strCon & ") "
                ElseIf Calc = "2" Then
                    strQuery &= ", '2' AS Calc " & _
                    " FROM FAINVNUM " & join & strCon & ") "
                Else
                    strQuery &= ", '1' AS Calc " & _
                     " FROM FAINVNUM " & join & strCon
                    strQuery &= vbCrLf & " UNION " & vbCrLf & SqlSelect & ", '2' AS Calc " & _
                    " FROM FAINVNUM " & join & strCon & ") "
                End If

                .Connection = myBOS.Connection
                .CommandText = strQuery
            End With
            Return comm
        End Using
    End Function

    ''' <summary>
    ''' Returns the date of the asset's earliest calculation operation, using the same ascending
    ''' ranking as GetFAFirstCalcDocument. When the asset has none, it returns
    ''' CommonConstants.maxOPDate instead of throwing.
    ''' </summary>
    Public Function GetFAFirstOPDate(InvNumID As Integer) As Date
        Using comm As New SqlCommand()
            With comm
                .Connection = myBOS.Connection()
                .CommandText =
                    " SELECT TOP(1) O.fDATE " + vbCrLf +
                    " FROM FACALCLIST AS L " + vbCrLf +
                    "   INNER JOIN FAOPERATIONS AS O " + vbCrLf +
                    "           ON (L.fOPID = O.fOPID) " + vbCrLf +
                    " WHERE L.fINVNUMID = @InvNumID " + vbCrLf +
                    " ORDER BY O.fDATE, O.fORDERNUM, O.fOPINDEX "
                .Parameters.Add("@InvNumID", SqlDbType.Int).Value = InvNumID

                Using reader As SqlDataReader = .ExecuteReader()
                    If reader.Read Then
                        Return CDate(reader(0))
                    Else
                        Return CommonConstants.maxOPDate
                    End If
                End Using

            End With
        End Using
    End Function
End Class
