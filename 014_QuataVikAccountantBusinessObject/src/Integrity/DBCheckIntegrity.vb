' Runs a series of integrity checks against the accounting database and turns each result set into
' a list of small row objects for a caller to report on. Every public method builds its own
' SqlCommand on the connection returned by the BusinessObjectsServer held in myBOS, sets a
' one-hour timeout, looks up column ordinals once before the row loop and returns a new list. Most
' checks do their matching in SQL with LEFT OUTER JOINs, where a NULL on the joined side marks a
' missing reference. The row objects carry both the stored code and the looked-up value, so a
' blank reference can be told apart from a dangling one. The methods share no state beyond myBOS
' and need no particular call order.
Imports System.Data.SqlClient
Imports QuataVik.Core
Namespace Integrity
''' <summary>
''' Holds only the server reference. Each check method creates and disposes its own command and
''' reader, so an instance keeps no cursor or result between calls.
''' </summary>
Friend Class DBCheckIntegrity
    ''' <summary>
    ''' Supplies the connection for every query, the VAT rate read by the sum check and the
    ''' materials cache used to resolve item codes.
    ''' </summary>
    Protected myBOS As BusinessObjectsServer

    ''' <summary>
    ''' Stores the server without checking it. A Nothing argument only shows up, as a
    ''' NullReferenceException, when a check method first calls Connection().
    ''' </summary>
    Public Sub New(BOS As BusinessObjectsServer)
        myBOS = BOS
    End Sub

    ''' <summary>
    ''' Collects server-side consistency messages as text lines. The errors raised by DBCC CHECKDB
    ''' come first, then one line per violation reported by DBCC CHECKCONSTRAINTS. Every line starts
    ''' with five spaces. An empty list means CHECKDB raised no SqlException and the constraint
    ''' check returned no violation rows. Any exception from the second command, or any non-SQL
    ''' exception from the first, is not caught and goes to the caller.
    ''' </summary>
    Public Function GetDataBaseCheckIntegrityList() As List(Of String)
        Dim result As New List(Of String)
        ' Declared here but filled only if the constraint check actually returns its result set.
        Dim ordTable, ordConstraint As Integer
        Using cmd As New SqlCommand
            With cmd
                .Connection = myBOS.Connection()
                ' CommandTimeout is in seconds, so each command may run for up to an hour instead
                ' of the 30-second default; a full database check on a large database needs that
                ' margin.
                .CommandTimeout = 3600
                .CommandText = " DBCC CHECKDB "
                Try
                    ' Errors that the check raises arrive as a single SqlException whose Errors
                    ' collection holds one SqlError per message, so the loop below reads them all
                    ' rather than just ex.Message.
                    .ExecuteNonQuery()
                Catch ex As SqlException
                    For i As Integer = 0 To ex.Errors.Count - 1
                        ' Messages numbered 8989 are left out. Every other message is trimmed,
                        ' indented and kept in the order the server sent it.
                        If ex.Errors(i).Number <> 8989 Then
                            result.Add(Space(5) & ex.Errors(i).Message.Trim())
                        End If
                    Next
                End Try
            End With
        End Using
        Using cmd As New SqlCommand
            cmd.Connection = myBOS.Connection()
            cmd.CommandTimeout = 3600
            ' The leading SELECT 1 gives the reader a known first result set. NextResult() then
            ' tells whether the constraint check produced a result set of its own. NO_INFOMSGS
            ' keeps informational output out of the stream.
            cmd.CommandText = " SELECT 1; DBCC CHECKCONSTRAINTS WITH ALL_CONSTRAINTS, NO_INFOMSGS "
            Using reader As SqlDataReader = cmd.ExecuteReader()
                With reader
                    ' Moves past the SELECT 1 set. False means the constraint check returned no
                    ' result set, and nothing more is added.
                    If .NextResult() Then
                        ordTable = .GetOrdinal("Table")
                        ordConstraint = .GetOrdinal("Constraint")
                        While .Read()
                            ' Table and constraint names are trimmed and joined by one space after
                            ' the five-space indent, so each violation becomes one line.
                            result.Add(Space(5) & .GetString(ordTable).Trim() & " " & .GetString(ordConstraint).Trim())
                        End While
                    End If
                End With
            End Using
            ' Returning inside the Using block still disposes the command before the list reaches
            ' the caller.
            Return result
        End Using
    End Function

    ''' <summary>
    ''' Sets stored balances in ACCREST beside turnovers summed from ENTRIES for the same account,
    ''' currency, partner and both analytics. It returns every key found on either side, ordered by
    ''' account, with its chart attributes and lookup flags. The method does not judge the figures.
    ''' It loads initial and current balances next to debit and credit turnovers, in both fSUMM
    ''' (NCC) and fCURSUMM (currency) form, so that the caller can compare them.
    ''' </summary>
    Public Function GetAccRestCheckIntegrityList() As List(Of ListOfAccRestIntegrity)
        Dim ordAcc, ordPartID, ordCur, ordAnalytic1, ordAnalytic2, ordType, ordLeaf, ordIdent, ordAccAnalytic1, ordAccAnalytic2, ordCurrencies, ordPartCode, ordAnalytic1Code, ordAnalytic2Code, ordInitCurRem, ordInitRem, ordCurRem, ordRem, ordCurTurnDb, ordCurTurnCr, ordTurnDb, ordTurnCr As Integer
        Dim result As New List(Of ListOfAccRestIntegrity)
        Dim item As ListOfAccRestIntegrity
        Using cmd As New SqlCommand
            cmd.Connection = myBOS.Connection()
            cmd.CommandTimeout = 3600
            ' TURN groups ENTRIES by the five key columns and splits on fDBCR: 1 counts as debit
            ' and 0 as credit. For example, two lines of one key, a debit of 100 and a credit of
            ' 30, give SUMMTURNDB 100 and SUMMTURNCR 30. The FULL JOIN keeps balances that have no
            ' entries and entries that have no balance row. IsNull takes each key column from
            ' whichever side exists and turns missing amounts into 0. Each lookup join's OR
            ' matches on whichever side exists.
            cmd.CommandText = " With TURN    AS (     SELECT E.fACC, E.fCUR, E.fPARTID, E.fANALYTIC1, E.fANALYTIC2           , SUM(CASE E.fDBCR WHEN 1 THEN E.fSUMM    ELSE 0 END) AS SUMMTURNDB           , SUM(CASE E.fDBCR WHEN 0 THEN E.fSUMM    ELSE 0 END) AS SUMMTURNCR           , SUM(CASE E.fDBCR WHEN 1 THEN E.fCURSUMM ELSE 0 END) AS CURSUMMTURNDB           , SUM(CASE E.fDBCR WHEN 0 THEN E.fCURSUMM ELSE 0 END) AS CURSUMMTURNCR      FROM ENTRIES AS E      GROUP BY E.fACC, E.fCUR, E.fPARTID, E.fANALYTIC1, E.fANALYTIC2       )  SELECT IsNull(E.fACC, R.fACC) AS fACC       , IsNull(E.fCUR, R.fCUR) AS fCUR       , IsNull(E.fPARTID, R.fPARTID) AS fPARTID       , IsNull(E.fANALYTIC1, R.fANALYTIC1) AS fANALYTIC1       , IsNull(E.fANALYTIC2, R.fANALYTIC2) AS fANALYTIC2       , COA.fLEAF, COA.fIDENT, COA.fTYPE, COA.fCURRENCIES       , COA.fANALYTIC1 AS fACCANALYTIC1, COA.fANALYTIC2 AS fACCANALYTIC2       , PART.fPARTCODE AS fPARTCODE       , AN1.fCODE AS fANALYTIC1CODE       , AN2.fCODE AS fANALYTIC2CODE       , IsNull(R.fINITREM     , 0) AS fINITREM       , IsNull(R.fINITCURREM  , 0) AS fINITCURREM       , IsNull(R.fREM         , 0) AS fREM       , IsNull(R.fCURREM      , 0) AS fCURREM       , IsNull(E.SUMMTURNDB   , 0) AS SUMMTURNDB       , IsNull(E.SUMMTURNCR   , 0) AS SUMMTURNCR       , IsNull(E.CURSUMMTURNDB, 0) AS CURSUMMTURNDB       , IsNull(E.CURSUMMTURNCR, 0) AS CURSUMMTURNCR  FROM TURN AS E          FULL JOIN ACCREST AS R                 ON (E.fACC = R.fACC AND E.fCUR = R.fCUR AND E.fPARTID = R.fPARTID                     AND E.fANALYTIC1 = R.fANALYTIC1 AND E.fANALYTIC2 = R.fANALYTIC2)    LEFT OUTER JOIN CHARTOFACC AS COA                 ON (E.fACC = COA.fACC OR R.fACC = COA.fACC)    LEFT OUTER JOIN PARTNERS AS PART                 ON (E.fPARTID = PART.fPARTID OR R.fPARTID = PART.fPARTID)    LEFT OUTER JOIN ANALYTICGROUPS1 AS AN1                 ON (E.fANALYTIC1 = AN1.fCODE OR R.fANALYTIC1 = AN1.fCODE)    LEFT OUTER JOIN ANALYTICGROUPS2 AS AN2                 ON (E.fANALYTIC2 = AN2.fCODE OR R.fANALYTIC2 = AN2.fCODE)  ORDER by fACC "
            Using reader As SqlDataReader = cmd.ExecuteReader()
                With reader
                    ' Ordinals are resolved once, before the loop, so each row is read by
                    ' position. A column renamed in the SQL text fails here with an
                    ' IndexOutOfRangeException, not inside the loop.
                    ordAcc = .GetOrdinal("fACC")
                    ordPartID = .GetOrdinal("fPARTID")
                    ordCur = .GetOrdinal("fCUR")
                    ordAnalytic1 = .GetOrdinal("fANALYTIC1")
                    ordAnalytic2 = .GetOrdinal("fANALYTIC2")
                    ordType = .GetOrdinal("fTYPE")
                    ordLeaf = .GetOrdinal("fLEAF")
                    ordIdent = .GetOrdinal("fIDENT")
                    ordAccAnalytic1 = .GetOrdinal("fACCANALYTIC1")
                    ordAccAnalytic2 = .GetOrdinal("fACCANALYTIC2")
                    ordCurrencies = .GetOrdinal("fCURRENCIES")
                    ordPartCode = .GetOrdinal("fPARTCODE")
                    ordAnalytic1Code = .GetOrdinal("fANALYTIC1CODE")
                    ordAnalytic2Code = .GetOrdinal("fANALYTIC2CODE")
                    ordInitCurRem = .GetOrdinal("fINITCURREM")
                    ordInitRem = .GetOrdinal("fINITREM")
                    ordCurRem = .GetOrdinal("fCURREM")
                    ordRem = .GetOrdinal("fREM")
                    ordCurTurnDb = .GetOrdinal("CURSUMMTURNDB")
                    ordCurTurnCr = .GetOrdinal("CURSUMMTURNCR")
                    ordTurnDb = .GetOrdinal("SUMMTURNDB")
                    ordTurnCr = .GetOrdinal("SUMMTURNCR")
                End With
                While reader.Read()
                    item = New ListOfAccRestIntegrity
                    With item
                        .AccCode = reader.GetString(ordAcc)
                        ' Key columns come from IsNull over both join sides, so they are filled
                        ' whenever either side supplied the key.
                        .PartID = reader.GetInt32(ordPartID)
                        .CurrCode = reader.GetString(ordCur)
                        .Analytic1Code = reader.GetString(ordAnalytic1)
                        .Analytic2Code = reader.GetString(ordAnalytic2)
                        ' A NULL fTYPE is taken to mean that no chart row matched. The other chart
                        ' fields are then left at their defaults rather than read, because they
                        ' are NULL as well.
                        If reader.IsDBNull(ordType) Then
                            .AccCodeNotExistInCOA = True
                        Else
                            .AccType = reader.GetString(ordType)
                            .AccLeaf = reader.GetBoolean(ordLeaf)
                            .AccIdent = reader.GetBoolean(ordIdent)
                            .AccAnalytic1 = reader.GetBoolean(ordAccAnalytic1)
                            .AccAnalytic2 = reader.GetBoolean(ordAccAnalytic2)
                            .AccCurrString = reader.GetString(ordCurrencies)
                        End If
                        ' A NULL fPARTCODE means the partner id matched no PARTNERS row. PartCode
                        ' then stays empty and the flag records the miss.
                        If reader.IsDBNull(ordPartCode) Then
                            .PartIDNotExistInPartners = True
                        Else
                            .PartCode = reader.GetString(ordPartCode)
                        End If
                        ' A blank analytic code is not a reference. Only a non-blank code whose
                        ' group lookup came back NULL is flagged; a blank code never is.
                        If Not String.IsNullOrWhiteSpace(.Analytic1Code) AndAlso reader.IsDBNull(ordAnalytic1Code) Then
                            .Analytic1CodeNotExist = True
                        End If
                        If Not String.IsNullOrWhiteSpace(.Analytic2Code) AndAlso reader.IsDBNull(ordAnalytic2Code) Then
                            .Analytic2CodeNotExist = True
                        End If
                        ' None of these amounts can be NULL, because the SQL wraps each in
                        ' IsNull(..., 0). A key with no balance row reads as zero balances, and
                        ' one with no entries reads as zero turnovers.
                        .InitRemCurr = reader.GetDecimal(ordInitCurRem)
                        .InitRemNCC = reader.GetDecimal(ordInitRem)
                        .RemCurr = reader.GetDecimal(ordCurRem)
                        .RemNCC = reader.GetDecimal(ordRem)
                        .SummTurnOverDbCurr = reader.GetDecimal(ordCurTurnDb)
                        .SummTurnOverCrCurr = reader.GetDecimal(ordCurTurnCr)
                        .SummTurnOverDbNCC = reader.GetDecimal(ordTurnDb)
                        .SummTurnOverCrNCC = reader.GetDecimal(ordTurnCr)
                    End With
                    result.Add(item)
                End While
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Turns each joined entry row into a ListOfEntriesIntegrity. For every reference that found no
    ''' match it sets a NotExist flag; where a match was found it copies the attributes. Deciding
    ''' which combinations count as errors is left to the caller. The SQL has no WHERE, so the list
    ''' covers all of ENTRIES after DISTINCT.
    ''' </summary>
    Public Function GetEntriesCheckIntegrityList() As List(Of ListOfEntriesIntegrity)
        Dim ordDate, ordBase, ordTrans, ordDbCr, ordAcc, ordPartID, ordCur, ordAccCor, ordPartIDCor, ordCurCor, ordLeaf, ordIdent, ordOffBalance, ordType, ordCurrencies, ordLeafCor, ordIdentCor, ordOffBalanceCor, ordTypeCor, ordCurrenciesCor, ordPartCode, ordPartCodeCor, ordDocType As Integer
        Dim ordAnalytic1, ordAnalytic2, ordAnalytic1Cor, ordAnalytic2Cor, ordAccAnalytic1, ordAccAnalytic2, ordAccAnalytic1Cor, ordAccAnalytic2Cor, ordAnalytic1Code, ordAnalytic2Code, ordAnalytic1CodeCor, ordAnalytic2CodeCor As Integer
        Dim result As New List(Of ListOfEntriesIntegrity)
        Dim item As ListOfEntriesIntegrity
        Using cmd As New SqlCommand
            cmd.Connection = myBOS.Connection()
            cmd.CommandTimeout = 3600
            ' One row is returned per distinct entry line. It carries chart data for both
            ' accounts, both partner codes, both sides' analytics with their group codes and the
            ' type of the base document.
            cmd.CommandText = " SELECT Distinct   E.fDATE, E.fBASE, E.fTRANS, E.fDBCR , E.fACC   , E.fPARTID   , E.fCUR , E.fACCCOR, E.fPARTIDCOR, E.fCURCOR , E.fANALYTIC1, E.fANALYTIC2, E.fANALYTIC1COR, E.fANALYTIC2COR , COADb.fLEAF AS fLEAF, COADb.fIDENT AS fIDENT , COADb.fTYPE AS fTYPE, COADb.fCURRENCIES AS fCURRENCIES , COADb.fOFFBALANCE AS fOFFBALANCE , COADb.fANALYTIC1 AS fACCANALYTIC1, COADb.fANALYTIC2 AS fACCANALYTIC2 , COACr.fLEAF AS fLEAFCOR, COACr.fIDENT AS fIDENTCOR , COACr.fTYPE AS fTYPECOR, COACr.fCURRENCIES AS fCURRENCIESCOR , COACr.fOFFBALANCE AS fOFFBALANCECOR , COACr.fANALYTIC1 AS fACCANALYTIC1COR, COACr.fANALYTIC2 AS fACCANALYTIC2COR , PARTDb.fPARTCODE AS fPARTCODE , PARTCr.fPARTCODE AS fPARTCODECOR , AN1Db.fCODE AS fANALYTIC1CODE, AN2Db.fCODE AS fANALYTIC2CODE, AN1Cr.fCODE AS fANALYTIC1CODECOR, AN2Cr.fCODE AS fANALYTIC2CODECOR , D.fDOCTYPE  FROM ENTRIES AS E    LEFT OUTER JOIN CHARTOFACC AS COADb                 ON (E.fACC = COADb.fACC)    LEFT OUTER JOIN CHARTOFACC AS COACr                 ON (E.fACCCOR = COACr.fACC)    LEFT OUTER JOIN PARTNERS AS PARTDb                 ON (E.fPARTID = PARTDb.fPARTID)    LEFT OUTER JOIN PARTNERS AS PARTCr                 ON (E.fPARTIDCOR = PARTCr.fPARTID)    LEFT OUTER JOIN ANALYTICGROUPS1 AS AN1Db                 ON (E.fANALYTIC1 = AN1Db.fCODE)    LEFT OUTER JOIN ANALYTICGROUPS2 AS AN2Db                 ON (E.fANALYTIC2 = AN2Db.fCODE)    LEFT OUTER JOIN ANALYTICGROUPS1 AS AN1Cr                 ON (E.fANALYTIC1COR = AN1Cr.fCODE)    LEFT OUTER JOIN ANALYTICGROUPS2 AS AN2Cr                 ON (E.fANALYTIC2COR = AN2Cr.fCODE)    LEFT OUTER JOIN DOCUMENTS AS D                 ON (E.fBASE = D.fISN) "
            Using reader As SqlDataReader = cmd.ExecuteReader()
                With reader
                    ordDate = .GetOrdinal("fDATE")
                    ordBase = .GetOrdinal("fBASE")
                    ordTrans = .GetOrdinal("fTRANS")
                    ordDbCr = .GetOrdinal("fDBCR")
                    ordAcc = .GetOrdinal("fACC")
                    ordPartID = .GetOrdinal("fPARTID")
                    ordCur = .GetOrdinal("fCUR")
                    ordAccCor = .GetOrdinal("fACCCOR")
                    ordPartIDCor = .GetOrdinal("fPARTIDCOR")
                    ordCurCor = .GetOrdinal("fCURCOR")
                    ordLeaf = .GetOrdinal("fLEAF")
                    ordIdent = .GetOrdinal("fIDENT")
                    ordOffBalance = .GetOrdinal("fOFFBALANCE")
                    ordType = .GetOrdinal("fTYPE")
                    ordCurrencies = .GetOrdinal("fCURRENCIES")
                    ordLeafCor = .GetOrdinal("fLEAFCOR")
                    ordIdentCor = .GetOrdinal("fIDENTCOR")
                    ordOffBalanceCor = .GetOrdinal("fOFFBALANCECOR")
                    ordTypeCor = .GetOrdinal("fTYPECOR")
                    ordCurrenciesCor = .GetOrdinal("fCURRENCIESCOR")
                    ordPartCode = .GetOrdinal("fPARTCODE")
                    ordPartCodeCor = .GetOrdinal("fPARTCODECOR")
                    ordDocType = .GetOrdinal("fDOCTYPE")
                    ordAnalytic1 = .GetOrdinal("fANALYTIC1")
                    ordAnalytic2 = .GetOrdinal("fANALYTIC2")
                    ordAnalytic1Cor = .GetOrdinal("fANALYTIC1COR")
                    ordAnalytic2Cor = .GetOrdinal("fANALYTIC2COR")
                    ordAccAnalytic1 = .GetOrdinal("fACCANALYTIC1")
                    ordAccAnalytic2 = .GetOrdinal("fACCANALYTIC2")
                    ordAccAnalytic1Cor = .GetOrdinal("fACCANALYTIC1COR")
                    ordAccAnalytic2Cor = .GetOrdinal("fACCANALYTIC2COR")
                    ordAnalytic1Code = .GetOrdinal("fANALYTIC1CODE")
                    ordAnalytic2Code = .GetOrdinal("fANALYTIC2CODE")
                    ordAnalytic1CodeCor = .GetOrdinal("fANALYTIC1CODECOR")
                    ordAnalytic2CodeCor = .GetOrdinal("fANALYTIC2CODECOR")
                End With
                While reader.Read()
                    item = New ListOfEntriesIntegrity
                    With item
                        .Date = reader.GetDateTime(ordDate)
                        .Base = reader.GetGuid(ordBase)
                        ' The typed getters fix the SQL types: fTRANS must be smallint, fDBCR bit
                        ' and fBASE uniqueidentifier, or the read throws InvalidCastException.
                        .Trans = reader.GetInt16(ordTrans)
                        .DbCr = reader.GetBoolean(ordDbCr)
                        .AccCode = reader.GetString(ordAcc)
                        .PartID = reader.GetInt32(ordPartID)
                        .CurrCode = reader.GetString(ordCur)
                        .AccCodeCor = reader.GetString(ordAccCor)
                        .PartIDCor = reader.GetInt32(ordPartIDCor)
                        .CurrCodeCor = reader.GetString(ordCurCor)
                        .Analytic1Code = reader.GetString(ordAnalytic1)
                        .Analytic2Code = reader.GetString(ordAnalytic2)
                        .Analytic1CodeCor = reader.GetString(ordAnalytic1Cor)
                        .Analytic2CodeCor = reader.GetString(ordAnalytic2Cor)
                        ' The account and its correspondent are checked separately. A NULL fTYPE
                        ' or fTYPECOR marks a missing chart row and leaves that side's attributes
                        ' at their defaults, while the other side is still filled.
                        If reader.IsDBNull(ordType) Then
                            .AccCodeNotExistInCOA = True
                        Else
                            .AccLeaf = reader.GetBoolean(ordLeaf)
                            .AccIdent = reader.GetBoolean(ordIdent)
                            .AccOffBalance = reader.GetBoolean(ordOffBalance)
                            .AccType = reader.GetString(ordType)
                            .AccCurrString = reader.GetString(ordCurrencies)
                            .AccAnalytic1 = reader.GetBoolean(ordAccAnalytic1)
                            .AccAnalytic2 = reader.GetBoolean(ordAccAnalytic2)
                        End If
                        If reader.IsDBNull(ordTypeCor) Then
                            .AccCodeCorNotExistInCOA = True
                        Else
                            .AccLeafCor = reader.GetBoolean(ordLeafCor)
                            .AccIdentCor = reader.GetBoolean(ordIdentCor)
                            .AccOffBalanceCor = reader.GetBoolean(ordOffBalanceCor)
                            .AccTypeCor = reader.GetString(ordTypeCor)
                            .AccCurrStringCor = reader.GetString(ordCurrenciesCor)
                            .AccAnalytic1Cor = reader.GetBoolean(ordAccAnalytic1Cor)
                            .AccAnalytic2Cor = reader.GetBoolean(ordAccAnalytic2Cor)
                        End If
                        ' As for the balances, only a non-blank analytic code with no matching
                        ' group is flagged.
                        .Analytic1CodeNotExist = Not String.IsNullOrWhiteSpace(.Analytic1Code) AndAlso reader.IsDBNull(ordAnalytic1Code)
                        .Analytic2CodeNotExist = Not String.IsNullOrWhiteSpace(.Analytic2Code) AndAlso reader.IsDBNull(ordAnalytic2Code)
                        .Analytic1CodeCorNotExist = Not String.IsNullOrWhiteSpace(.Analytic1CodeCor) AndAlso reader.IsDBNull(ordAnalytic1CodeCor)
                        .Analytic2CodeCorNotExist = Not String.IsNullOrWhiteSpace(.Analytic2CodeCor) AndAlso reader.IsDBNull(ordAnalytic2CodeCor)
                        ' Partner lookups follow the same rule for both sides. A NULL code sets
                        ' the NotExist flag; otherwise the found code is stored.
                        If reader.IsDBNull(ordPartCode) Then
                            .PartIDNotExistInPartners = True
                        Else
                            .PartCode = reader.GetString(ordPartCode)
                        End If
                        If reader.IsDBNull(ordPartCodeCor) Then
                            .PartIDCorNotExistInPartners = True
                        Else
                            .PartCodeCor = reader.GetString(ordPartCodeCor)
                        End If
                        ' DocType stays 0 when no DOCUMENTS row has an fISN equal to the entry's
                        ' fBASE, so 0 also stands for a missing base document.
                        If Not reader.IsDBNull(ordDocType) Then
                            .DocType = reader.GetByte(ordDocType)
                        End If
                    End With
                    result.Add(item)
                End While
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Finds draft entry lines whose fBASE points at no document. It returns one
    ''' ListOfEntriesIntegrity per distinct base and account pair. Only Base, AccCode (from fACCDB)
    ''' and AccCodeCor (from fACCCR) are filled. Every other field of the shared row type keeps its
    ''' default, so chart, partner and analytic flags on these items carry no information.
    ''' </summary>
    Public Function GetDraftEntriesCheckIntegrityList() As List(Of ListOfEntriesIntegrity)
        Dim ordBase, ordAccDb, ordAccCr As Integer
        Dim result As New List(Of ListOfEntriesIntegrity)
        Dim item As ListOfEntriesIntegrity
        Using cmd As New SqlCommand
            cmd.Connection = myBOS.Connection()
            cmd.CommandTimeout = 3600
            ' NOT EXISTS keeps a draft line only when no DOCUMENTS row has an fISN equal to its
            ' fBASE. DISTINCT reduces the many lines of one orphaned draft to one row per account
            ' pair.
            cmd.CommandText = " SELECT Distinct   fBASE , fACCDB, fACCCR  FROM DRAFTENTRIES  WHERE     NOT EXISTS(             SELECT * FROM DOCUMENTS             WHERE DRAFTENTRIES.fBASE = fISN               ) "
            Using reader As SqlDataReader = cmd.ExecuteReader()
                With reader
                    ordBase = .GetOrdinal("fBASE")
                    ordAccDb = .GetOrdinal("fACCDB")
                    ordAccCr = .GetOrdinal("fACCCR")
                End With
                While reader.Read()
                    item = New ListOfEntriesIntegrity
                    item.Base = reader.GetGuid(ordBase)
                    item.AccCode = reader.GetString(ordAccDb)
                    item.AccCodeCor = reader.GetString(ordAccCr)
                    result.Add(item)
                End While
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Lists every document with its base document reference and with markers for its posted and
    ''' draft entries. EntriesBase is set only when an ENTRIES line with fTRANS = 1 and fDBCR = 1
    ''' exists for the document. DraftEntriesBase is set only when a DRAFTENTRIES line with fTRANS =
    ''' 1 exists. Otherwise both stay Nothing, and comparing them with ISN shows which kind of entry
    ''' the document lacks.
    ''' </summary>
    Public Function GetDocumentsCheckIntegrityList() As List(Of ListOfDocumentsIntegrity)
        Dim ordDate, ordISN, ordOrderNum, ordDocNum, ordBaseISN, ordEntriesBase, ordDocType, ordDraftBase, ordDocState As Integer
        Dim result As New List(Of ListOfDocumentsIntegrity)
        Dim item As ListOfDocumentsIntegrity
        Using cmd As New SqlCommand
            cmd.Connection = myBOS.Connection()
            cmd.CommandTimeout = 3600
            ' There is no DISTINCT. A document that matches several such entry or draft lines
            ' appears once for each combination of joined rows.
            cmd.CommandText = " SELECT   D.fDOCTYPE, D.fISN, D.fBASEISN , D.fDOCNUM, D.fDATE, D.fORDERNUM , E.fBASE AS ENTRIESBASE , DRAFTENTRIES.fBASE AS DRAFTBASE, fDOCSTATE  FROM DOCUMENTS AS D    LEFT OUTER JOIN ENTRIES AS E                 ON (D.fISN = E.fBASE AND E.fTRANS = 1 AND E.fDBCR = 1)    LEFT OUTER JOIN DRAFTENTRIES                 ON (D.fISN = DRAFTENTRIES.fBASE AND DRAFTENTRIES.fTRANS = 1) "
            Using reader As SqlDataReader = cmd.ExecuteReader()
                With reader
                    ordDate = .GetOrdinal("fDATE")
                    ordISN = .GetOrdinal("fISN")
                    ordOrderNum = .GetOrdinal("fORDERNUM")
                    ordDocNum = .GetOrdinal("fDOCNUM")
                    ordBaseISN = .GetOrdinal("fBASEISN")
                    ordEntriesBase = .GetOrdinal("ENTRIESBASE")
                    ordDocType = .GetOrdinal("fDOCTYPE")
                    ordDraftBase = .GetOrdinal("DRAFTBASE")
                    ordDocState = .GetOrdinal("fDOCSTATE")
                End With
                While reader.Read()
                    item = New ListOfDocumentsIntegrity
                    With item
                        .Date = reader.GetDateTime(ordDate)
                        .ISN = reader.GetGuid(ordISN)
                        .OrderNum = reader.GetInt32(ordOrderNum)
                        .DocNum = reader.GetString(ordDocNum)
                        ' fBASEISN may be NULL. BaseISN is nullable and then stays Nothing rather
                        ' than holding a default Guid.
                        If Not reader.IsDBNull(ordBaseISN) Then
                            .BaseISN = reader.GetGuid(ordBaseISN)
                        End If
                        If Not reader.IsDBNull(ordEntriesBase) Then
                            .EntriesBase = reader.GetGuid(ordEntriesBase)
                        End If
                        If Not reader.IsDBNull(ordDraftBase) Then
                            .DraftEntriesBase = reader.GetGuid(ordDraftBase)
                        End If
                        .fDocState = reader.GetByte(ordDocState)
                        .DocType = reader.GetByte(ordDocType)
                        ' DocType 0 gets no name, so DocTypeName stays empty. Any other value is
                        ' cast to DocumentType and decoded by modDocs.DecodeDocType, with True as
                        ' its second argument.
                        If .DocType <> 0 Then
                            .DocTypeName = modDocs.DecodeDocType(CType(.DocType, DocumentType), True)
                        End If
                    End With
                    result.Add(item)
                End While
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Reports each date on which two or more non-deleted documents share the same non-zero order
    ''' number. It yields one item per (date, order number) pair. For example, three documents on
    ''' one day all numbered 7 give a single item with OrderNum 7, and two documents on different
    ''' days numbered 7 give none.
    ''' </summary>
    Public Function GetDocumentsOrderNumCheckIntegrityList() As List(Of ListOfDocumentsOrderNumIntegrity)
        Dim ordDate, ordOrderNum As Integer
        Dim result As New List(Of ListOfDocumentsOrderNumIntegrity)
        Dim item As ListOfDocumentsOrderNumIntegrity
        Using cmd As New SqlCommand
            cmd.Connection = myBOS.Connection()
            cmd.CommandTimeout = 3600
            ' The HAVING clause drops order number 0, so documents without a number never count as
            ' duplicates. DocumentState.Deleted is concatenated into the text to exclude deleted
            ' documents.
            cmd.CommandText = " SELECT   fDATE, fORDERNUM  FROM DOCUMENTS  WHERE NOT fDOCSTATE = " & DocumentState.Deleted & "  GROUP BY fDATE, fORDERNUM  HAVING COUNT(fORDERNUM) > 1 AND fORDERNUM <> 0 "
            Using reader As SqlDataReader = cmd.ExecuteReader()
                With reader
                    ordDate = .GetOrdinal("fDATE")
                    ordOrderNum = .GetOrdinal("fORDERNUM")
                    While .Read()
                        item = New ListOfDocumentsOrderNumIntegrity
                        item.Date = .GetDateTime(ordDate)
                        item.OrderNum = .GetInt32(ordOrderNum)
                        result.Add(item)
                    End While
                End With
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Returns each service with its account, the currency of its price list rows, and whether the
    ''' account exists in the chart and is a leaf. A service with price list rows in several
    ''' currencies appears once per currency. A service with no price list appears once with an
    ''' empty currency, because IsNull turns the missing fCUR into ''.
    ''' </summary>
    Public Function GetServicesCheckIntegrityList() As List(Of ListOfServicesIntegrity)
        Dim ordServCode, ordAcc, ordLeaf, ordCur As Integer
        Dim result As New List(Of ListOfServicesIntegrity)
        Dim item As ListOfServicesIntegrity
        Using cmd As New SqlCommand
            cmd.Connection = myBOS.Connection()
            cmd.CommandTimeout = 3600
            cmd.CommandText = " SELECT Distinct   fSERVCODE , S.fACC , IsNull(PRCLIST.fCUR, '') AS fCUR , COA.fLEAF  FROM SERVICES AS S    LEFT OUTER JOIN CHARTOFACC AS COA                 ON (S.fACC = COA.fACC)    LEFT OUTER JOIN SERVPRICELIST AS PRCLIST                 ON (S.fSERVID = PRCLIST.fSERVID) "
            Using reader As SqlDataReader = cmd.ExecuteReader()
                With reader
                    ordServCode = .GetOrdinal("fSERVCODE")
                    ordAcc = .GetOrdinal("fACC")
                    ordLeaf = .GetOrdinal("fLEAF")
                    ordCur = .GetOrdinal("fCUR")
                End With
                While reader.Read()
                    item = New ListOfServicesIntegrity
                    With item
                        .ServCode = reader.GetString(ordServCode)
                        .AccCode = reader.GetString(ordAcc)
                        .CurrCode = reader.GetString(ordCur)
                        ' A NULL fLEAF is read as "no chart row". The not-exist flag is set and
                        ' AccLeaf keeps False, so a caller must check the flag before AccLeaf.
                        If reader.IsDBNull(ordLeaf) Then
                            .AccCodeNotExistInCOA = True
                        Else
                            .AccLeaf = reader.GetBoolean(ordLeaf)
                        End If
                    End With
                    result.Add(item)
                End While
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Returns every ACCOUNTSINBANK row with its chart account and currency, and whether that
    ''' account exists and is a leaf. The SQL has no filter, so the list is as long as the table and
    ''' the caller picks the rows that are missing or not a leaf.
    ''' </summary>
    Public Function GetAccInBankCheckIntegrityList() As List(Of ListOfAccInBankIntegrity)
        Dim ordAccount, ordAcc, ordLeaf, ordCurr As Integer
        Dim result As New List(Of ListOfAccInBankIntegrity)
        Dim item As ListOfAccInBankIntegrity
        Using cmd As New SqlCommand
            cmd.Connection = myBOS.Connection()
            cmd.CommandTimeout = 3600
            cmd.CommandText = " SELECT   fACCOUNT , A.fACC, A.fCURR , COA.fLEAF  FROM ACCOUNTSINBANK AS A    LEFT OUTER JOIN CHARTOFACC AS COA                 ON (A.fACC = COA.fACC) "
            Using reader As SqlDataReader = cmd.ExecuteReader()
                With reader
                    ordAccount = .GetOrdinal("fACCOUNT")
                    ordAcc = .GetOrdinal("fACC")
                    ordLeaf = .GetOrdinal("fLEAF")
                    ordCurr = .GetOrdinal("fCURR")
                End With
                While reader.Read()
                    item = New ListOfAccInBankIntegrity
                    With item
                        ' SettlAcc holds the row's own fACCOUNT. AccCode is the chart account the
                        ' row points to.
                        .SettlAcc = reader.GetString(ordAccount)
                        .AccCode = reader.GetString(ordAcc)
                        .CurrCode = reader.GetString(ordCurr)
                        If reader.IsDBNull(ordLeaf) Then
                            .AccCodeNotExistInCOA = True
                        Else
                            .AccLeaf = reader.GetBoolean(ordLeaf)
                        End If
                    End With
                    result.Add(item)
                End While
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Applies the same pattern as the bank account check to CASHES, keyed by fCODE. Every row
    ''' comes back with its chart account and currency, and the leaf lookup decides the not-exist
    ''' flag or the leaf value.
    ''' </summary>
    Public Function GetCashesCheckIntegrityList() As List(Of ListOfCashesIntegrity)
        Dim ordCode, ordAcc, ordLeaf, ordCurr As Integer
        Dim result As New List(Of ListOfCashesIntegrity)
        Dim item As ListOfCashesIntegrity
        Using cmd As New SqlCommand
            cmd.Connection = myBOS.Connection()
            cmd.CommandTimeout = 3600
            cmd.CommandText = " SELECT   fCODE , A.fACC, A.fCURR , COA.fLEAF  FROM CASHES AS A    LEFT OUTER JOIN CHARTOFACC AS COA                 ON (A.fACC = COA.fACC) "
            Using reader As SqlDataReader = cmd.ExecuteReader()
                With reader
                    ordCode = .GetOrdinal("fCODE")
                    ordAcc = .GetOrdinal("fACC")
                    ordLeaf = .GetOrdinal("fLEAF")
                    ordCurr = .GetOrdinal("fCURR")
                End With
                While reader.Read()
                    item = New ListOfCashesIntegrity
                    With item
                        .CashCode = reader.GetString(ordCode)
                        .AccCode = reader.GetString(ordAcc)
                        .CurrCode = reader.GetString(ordCurr)
                        If reader.IsDBNull(ordLeaf) Then
                            .AccCodeNotExistInCOA = True
                        Else
                            .AccLeaf = reader.GetBoolean(ordLeaf)
                        End If
                    End With
                    result.Add(item)
                End While
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Returns only the broken rows of MTCOMPLECTS. These are rows whose source id names a material
    ''' (type '1') absent from MATERIALS, or a service (type '2') absent from SERVICES. Because the
    ''' SQL already keeps only missing sources, every item gets SourceDoesNotExistInMTOrServ = True.
    ''' Rows of any other type are never returned.
    ''' </summary>
    Public Function GetMTComplectCheckIntegrityList() As List(Of ListOfMTComplectIntegrity)
        Dim ordDestID, ordSourceID, ordType As Integer
        Dim result As New List(Of ListOfMTComplectIntegrity)
        Dim item As ListOfMTComplectIntegrity
        Using cmd As New SqlCommand
            cmd.Connection = myBOS.Connection()
            cmd.CommandTimeout = 3600
            ' Each half keeps the rows whose LEFT JOIN found nothing (the joined id IS NULL).
            ' UNION ALL joins the two halves without a duplicate-removing sort.
            cmd.CommandText = " SELECT C.fMTDESTID, C.fMTSOURCEID, M.fMTID, C.fTYPE  FROM MTCOMPLECTS AS C    LEFT OUTER JOIN MATERIALS M                 ON (C.fMTSOURCEID = M.fMTID)  WHERE fTYPE = '1'    AND (M.fMTID IS NULL)  UNION ALL  SELECT C.fMTDESTID, C.fMTSOURCEID, S.fSERVID, C.fTYPE  FROM MTCOMPLECTS AS C    LEFT OUTER JOIN SERVICES S                 ON (C.fMTSOURCEID = S.fSERVID)  WHERE fTYPE = '2'    AND (S.fSERVID IS NULL) "
            Using reader As SqlDataReader = cmd.ExecuteReader()
                With reader
                    ordDestID = .GetOrdinal("fMTDESTID")
                    ordSourceID = .GetOrdinal("fMTSOURCEID")
                    .GetOrdinal("fMTID")
                    ordType = .GetOrdinal("fTYPE")
                    While .Read()
                        item = New ListOfMTComplectIntegrity
                        item.MTDestID = reader.GetInt32(ordDestID)
                        item.MTSourceID = reader.GetInt32(ordSourceID)
                        ' fTYPE is read as a string, matching the '1' and '2' literals the SQL
                        ' compares it with.
                        item.Type = reader.GetString(ordType)
                        item.SourceDoesNotExistInMTOrServ = True
                        result.Add(item)
                    End While
                End With
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Returns every SALES row with its party keys, storage and item. PartyNotExist is set when no
    ''' PARTIES row matches both fPARTYBASE and fPARTYROW. The SQL does not filter, so the list is
    ''' as long as SALES and the caller selects the flagged rows.
    ''' </summary>
    Public Function GetSalesCheckIntegrityList() As List(Of ListOfSalesIntegrity)
        Dim ordPartyBase, ordPartyRow, ordStorage, ordItemType, ordItemID, ordPartyNotExist As Integer
        Dim result As New List(Of ListOfSalesIntegrity)
        Dim item As ListOfSalesIntegrity
        Using cmd As New SqlCommand
            cmd.Connection = myBOS.Connection()
            cmd.CommandTimeout = 3600
            ' The CASE gives an int: 1 when the joined party key is NULL, meaning no row matched
            ' the pair, and 0 otherwise. That is why it is read with GetInt32 and compared with 0.
            cmd.CommandText = " SELECT S.fPARTYBASE, S.fPARTYROW, S.fSTORAGE, S.fITEMTYPE, S.fITEMID , S.fBASE , (CASE WHEN P.fPARTYBASE IS NULL OR P.fPARTYROW IS NULL THEN 1        ELSE 0 END) AS PARTYNOTEXIST  FROM SALES AS S    LEFT OUTER JOIN PARTIES AS P                 ON (S.fPARTYBASE = P.fPARTYBASE AND S.fPARTYROW = P.fPARTYROW) "
            Using reader As SqlDataReader = cmd.ExecuteReader()
                With reader
                    ordPartyBase = .GetOrdinal("fPARTYBASE")
                    ordPartyRow = .GetOrdinal("fPARTYROW")
                    ordStorage = .GetOrdinal("fSTORAGE")
                    ordItemType = .GetOrdinal("fITEMTYPE")
                    ordItemID = .GetOrdinal("fITEMID")
                    .GetOrdinal("fBASE")
                    ordPartyNotExist = .GetOrdinal("PARTYNOTEXIST")
                    While .Read()
                        item = New ListOfSalesIntegrity
                        item.PartyBase = reader.GetGuid(ordPartyBase)
                        item.PartyRow = reader.GetInt32(ordPartyRow)
                        item.Storage = reader.GetString(ordStorage)
                        item.ItemType = reader.GetString(ordItemType)
                        item.ItemId = reader.GetInt32(ordItemID)
                        item.PartyNotExist = reader.GetInt32(ordPartyNotExist) <> 0
                        result.Add(item)
                    End While
                End With
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Compares MTHI movements with SALES lines row by row and returns only the mismatches, ordered
    ''' by date, document and material. H totals MTHI per base, date, row id and material for the
    ''' operations that pass the fOP condition. S totals the material rows of SALES per base and row
    ''' id. A row is reported when no S group matches, or when the count, quantity, cost, sum or
    ''' currency sum differs.
    ''' </summary>
    Public Function GetMTHISalesIntegrityList() As List(Of ListOfMTHISalesIntegrity)
        Dim ordHBase, ordHRowCount, ordHTotalQty, ordHTotalCostSumm, ordHTotalSumm, ordHTotalCurSumm, ordSBase, ordSRowCount, ordSTotalQty, ordSTotalCostSumm, ordSTotalSumm, ordSTotalCurSumm, ordMTCode As Integer
        Dim result As New List(Of ListOfMTHISalesIntegrity)
        Dim item As ListOfMTHISalesIntegrity
        Using cmd As New SqlCommand
            With cmd
                .Connection = myBOS.Connection()
                .CommandTimeout = 3600
                ' For example, an H group with fHTOTALQTY 10 joined to an S group with fSTOTALQTY
                ' 8 is returned with both totals. An H group with no SALES rows is returned with
                ' the S columns NULL. The fOP filter comes from CreateListCondition on the list '+
                ' R T', and InvoiceRowType.Materials is inserted as the fITEMTYPE literal. Because
                ' H also groups by fMTID, each material in one base row is compared with the same
                ' S totals.
                .CommandText = "WITH H AS (     SELECT fBASE AS fHBASE, fDATE, fROWID AS fHROWID, fMTID, COUNT(fROWID) AS fHROWCOUNT     , SUM(fQTY) AS fHTOTALQTY, SUM(fCOSTSUMM) AS fHTOTALCOSTSUMM     , SUM(fSUMM) AS fHTOTALSUMM, SUM(fCURSUMM) AS fHTOTALCURSUMM     FROM MTHI     WHERE " & "+ R T".CreateListCondition("fOP", " ", False) & "    GROUP BY fBASE, fDATE, fROWID, fMTID ), S AS (     SELECT fBASE AS fSBASE, fROWID AS fSROWID, COUNT(fROWID) AS fSROWCOUNT     , SUM(fQTY) AS fSTOTALQTY, SUM(fCOSTSUMM) AS fSTOTALCOSTSUMM     , SUM(fSUMM) AS fSTOTALSUMM, SUM(fCURSUMM) AS fSTOTALCURSUMM     FROM SALES     WHERE fITEMTYPE = '" & InvoiceRowType.Materials & "'     GROUP BY fBASE, fROWID ) SELECT H.fHBASE, H.fHROWCOUNT, H.fHTOTALQTY, H.fHTOTALCOSTSUMM, H.fHTOTALSUMM , H.fHTOTALCURSUMM, S.fSBASE, S.fSROWCOUNT, S.fSTOTALQTY, S.fSTOTALCOSTSUMM , S.fSTOTALSUMM, S.fSTOTALCURSUMM, IsNull(M.fMTCODE, '') AS fMTCODE FROM H LEFT OUTER JOIN S     ON (H.fHBASE = S.fSBASE AND H.fHROWID = S.fSROWID) LEFT OUTER JOIN MATERIALS AS M     ON (H.fMTID = M.fMTID) WHERE S.fSBASE IS NULL OR H.fHROWCOUNT <> S.fSROWCOUNT OR H.fHTOTALQTY <> S.fSTOTALQTY     OR H.fHTOTALCOSTSUMM <> S.fSTOTALCOSTSUMM OR H.fHTOTALSUMM <> S.fSTOTALSUMM     OR H.fHTOTALCURSUMM <> S.fSTOTALCURSUMM ORDER BY H.fDATE, H.fHBASE, H.fMTID "
                Using reader As SqlDataReader = .ExecuteReader()
                    With reader
                        ordHBase = .GetOrdinal("fHBASE")
                        ordHRowCount = .GetOrdinal("fHROWCOUNT")
                        ordHTotalQty = .GetOrdinal("fHTOTALQTY")
                        ordHTotalCostSumm = .GetOrdinal("fHTOTALCOSTSUMM")
                        ordHTotalSumm = .GetOrdinal("fHTOTALSUMM")
                        ordHTotalCurSumm = .GetOrdinal("fHTOTALCURSUMM")
                        ordSBase = .GetOrdinal("fSBASE")
                        ordSRowCount = .GetOrdinal("fSROWCOUNT")
                        ordSTotalQty = .GetOrdinal("fSTOTALQTY")
                        ordSTotalCostSumm = .GetOrdinal("fSTOTALCOSTSUMM")
                        ordSTotalSumm = .GetOrdinal("fSTOTALSUMM")
                        ordSTotalCurSumm = .GetOrdinal("fSTOTALCURSUMM")
                        ordMTCode = .GetOrdinal("fMTCODE")
                        While .Read()
                            item = New ListOfMTHISalesIntegrity
                            With item
                                .H_Base = reader.GetGuid(ordHBase)
                                .MTCode = reader.GetString(ordMTCode)
                                ' COUNT yields an int, matching GetInt32. The SUM columns are read
                                ' with GetDecimal, so fQTY and the sum columns must be
                                ' decimal-typed in both tables.
                                .H_RowCount = reader.GetInt32(ordHRowCount)
                                .H_TotalQty = reader.GetDecimal(ordHTotalQty)
                                .H_TotalCostSumm = reader.GetDecimal(ordHTotalCostSumm)
                                .H_TotalSumm = reader.GetDecimal(ordHTotalSumm)
                                .H_TotalCurSumm = reader.GetDecimal(ordHTotalCurSumm)
                                ' The S fields are filled only when a SALES group matched.
                                ' Otherwise they keep their defaults and the mismatch is one of
                                ' missing sales, not of differing totals.
                                If Not reader.IsDBNull(ordSBase) Then
                                    .S_Base = reader.GetGuid(ordSBase)
                                    .S_RowCount = reader.GetInt32(ordSRowCount)
                                    .S_TotalQty = reader.GetDecimal(ordSTotalQty)
                                    .S_TotalCostSumm = reader.GetDecimal(ordSTotalCostSumm)
                                    .S_TotalSumm = reader.GetDecimal(ordSTotalSumm)
                                    .S_TotalCurSumm = reader.GetDecimal(ordSTotalCurSumm)
                                End If
                            End With
                            result.Add(item)
                        End While
                    End With
                End Using
            End With
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Checks MTINVOICELIST rows of saved documents whose type passes the condition built from
    ''' MTInvoiceDoc and MTReturnFromCustomerDoc against SALES totals for the same base and row id.
    ''' It returns the rows that have no SALES group, or whose fQUANTITY or fSUMMA1 differ from the
    ''' summed fQTY or fCURSUMM. Each item carries the row's item code, looked up by item type, or
    ''' '' when the lookup misses.
    ''' </summary>
    Public Function GetMTListsSalesIntegrityList() As List(Of ListOfMTListsSalesIntegrity)
        Dim ordISN, ordItemType, ordItemCode, ordQuantity, ordSumma1, ordBase, ordTotalQty, ordTotalCurSumm, ordRowCount As Integer
        Dim result As New List(Of ListOfMTListsSalesIntegrity)
        Dim item As ListOfMTListsSalesIntegrity
        Using cmd As New SqlCommand
            With cmd
                .Connection = myBOS.Connection()
                .CommandTimeout = 3600
                ' For example, a list row with fQUANTITY 5 whose SALES lines for the same fISN and
                ' fROWID sum to 4 is returned. A row whose quantity and fSUMMA1 both equal the
                ' SALES totals is not. Each of the materials, services and FAINVNUM joins tests
                ' its own item type, and the CASE reads the code from the join matching the row's
                ' type; any type other than materials or services falls to FAINVNUM.
                .CommandText = "WITH SL AS (     SELECT fBASE, fROWID, COUNT(*) AS fROWCOUNT     , SUM(fQTY) AS fTOTALQTY, SUM(fCURSUMM) AS fTOTALCURSUMM     FROM SALES     GROUP BY fBASE, fROWID ) SELECT L.fISN, L.fITEMTYPE, L.fQUANTITY, L.fSUMMA1 , fITEMCODE =     CASE L.fITEMTYPE         WHEN '" & InvoiceRowType.Materials & "' THEN IsNull(M.fMTCODE, '')         WHEN '" & InvoiceRowType.Services & "' THEN IsNull(S.fSERVCODE, '')        ELSE IsNull(F.fINVNUMCODE, '')     END , SL.fBASE, SL.fTOTALQTY, SL.fTOTALCURSUMM, SL.fROWCOUNT FROM MTINVOICELIST AS L INNER JOIN DOCUMENTS AS D     ON (L.fISN = D.fISN) LEFT OUTER JOIN SL     ON (L.fISN = SL.fBASE AND L.fROWID = SL.fROWID) LEFT OUTER JOIN MATERIALS AS M     ON (M.fMTID = L.fITEMID AND L.fITEMTYPE = '" & InvoiceRowType.Materials & "') LEFT OUTER JOIN SERVICES AS S     ON (S.fSERVID = L.fITEMID AND L.fITEMTYPE = '" & InvoiceRowType.Services & "') LEFT OUTER JOIN FAINVNUM AS F     ON (F.fINVNUMID = L.fITEMID AND L.fITEMTYPE = '" & InvoiceRowType.FixedAssets & "') WHERE D.fDOCSTATE = " & DocumentState.Saved & " " & ("+ " & DocumentType.MTInvoiceDoc & " " & DocumentType.MTReturnFromCustomerDoc).CreateListCondition("D.fDOCTYPE", " ", True) & "    AND (SL.fBASE IS NULL OR L.fQUANTITY <> SL.fTOTALQTY OR L.fSUMMA1 <> SL.fTOTALCURSUMM) ORDER BY D.fDATE, D.fISN, L.fITEMID "
                Using reader As SqlDataReader = .ExecuteReader()
                    With reader
                        ordISN = .GetOrdinal("fISN")
                        ordItemType = .GetOrdinal("fITEMTYPE")
                        ordItemCode = .GetOrdinal("fITEMCODE")
                        ordQuantity = .GetOrdinal("fQUANTITY")
                        ordSumma1 = .GetOrdinal("fSUMMA1")
                        ordBase = .GetOrdinal("fBASE")
                        ordTotalQty = .GetOrdinal("fTOTALQTY")
                        ordTotalCurSumm = .GetOrdinal("fTOTALCURSUMM")
                        ordRowCount = .GetOrdinal("fROWCOUNT")
                        While .Read()
                            item = New ListOfMTListsSalesIntegrity
                            With item
                                .ISN = reader.GetGuid(ordISN)
                                .ItemType = reader.GetString(ordItemType)
                                .ItemCode = reader.GetString(ordItemCode)
                                ' When no SALES group exists, Base, Quantity, Summa1 and the
                                ' totals all keep their defaults. Only ISN, ItemType and ItemCode
                                ' then describe the row, even though the list row has its own
                                ' quantity.
                                If Not reader.IsDBNull(ordBase) Then
                                    .Base = reader.GetGuid(ordBase)
                                    .Quantity = reader.GetDecimal(ordQuantity)
                                    .TotalQty = reader.GetDecimal(ordTotalQty)
                                    .Summa1 = reader.GetDecimal(ordSumma1)
                                    .TotalCurSumm = reader.GetDecimal(ordTotalCurSumm)
                                    .RowCount = reader.GetInt32(ordRowCount)
                                End If
                            End With
                            result.Add(item)
                        End While
                    End With
                End Using
            End With
        End Using
        Return result
    End Function

    Public Function GetListOfSummaAndSummaVATIntegrity() As List(Of ListOfSummaAndSummaVATIntegrity)
        Dim ordISN, ordDocType, ordVATType, ordSumm, ordBody, ordVAT As Integer
        Dim body As DocumentBodyReader
        Dim summa As Decimal
        Dim result As New List(Of ListOfSummaAndSummaVATIntegrity)
        Dim item As ListOfSummaAndSummaVATIntegrity
        Dim constVAT As Decimal
        Using cmd As New SqlCommand
            With cmd
                .Connection = myBOS.Connection()
                .CommandTimeout = 3600
                .CommandText = "SELECT fISN, fDOCTYPE, fVATTYPE, fSUMM, fBODY FROM DOCUMENTS "
                .CommandText &= "WHERE " & ("+ " & DocumentType.MTInvoiceDoc).CreateListCondition("fDOCTYPE", " ", False) & " "
                .CommandText &= "ORDER BY fDATE "
                ' SequentialAccess streams the fBODY column. Columns must then be read in select
                ' order, and the loop reads fISN, fDOCTYPE, fVATTYPE, fSUMM and fBODY in exactly
                ' that order. Reading an earlier column after a later one throws
                ' InvalidOperationException.
                Using reader As SqlDataReader = .ExecuteReader(CommandBehavior.SequentialAccess)
                    With reader
                        ordISN = .GetOrdinal("fISN")
                        ordDocType = .GetOrdinal("fDOCTYPE")
                        ordVATType = .GetOrdinal("fVATTYPE")
                        ordSumm = .GetOrdinal("fSUMM")
                        ordBody = .GetOrdinal("fBODY")
                        While .Read()
                            item = New ListOfSummaAndSummaVATIntegrity
                            With item
                                .ISN = reader.GetGuid(ordISN)
                                .DocType = CType(reader.GetByte(ordDocType), DocumentType)
                                .VATType = reader.GetString(ordVATType)
                                .Summa = reader.GetDecimal(ordSumm)
                                ' DocumentBodyReader parses the text of fBODY. SummVAT is always
                                ' read. The exchange values are read only for MTInvoiceDoc, so
                                ' other types keep CurExChng and CourseCount at 1.
                                body = New DocumentBodyReader(reader.GetString(ordBody))
                                .SummaVAT = body.GetDecimal("SummVAT")
                                If .DocType = DocumentType.MTInvoiceDoc Then
                                    .CurExChng = body.GetDecimal("CurExChng")
                                    .CourseCount = body.GetDecimal("CourseCount")
                                End If
                            End With
                            result.Add(item)
                        End While
                    End With
                End Using
                ' The VAT rate is read once, after the first reader is disposed, and reused for
                ' every document.
                constVAT = myBOS.Params().VAT
                ' The parameter is added only once and the loop just reassigns its value. The
                ' command text has to be replaced because it still holds the document query from
                ' the first pass.
                .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier)
                For Each listItem As ListOfSummaAndSummaVATIntegrity In result
                    .CommandText = "SELECT fSUMMA, fVAT FROM MTINVOICELIST WHERE fISN = @ISN "
                    .Parameters("@ISN").Value = listItem.ISN
                    Using listReader As SqlDataReader = .ExecuteReader()
                        With listReader
                            ordSumm = .GetOrdinal("fSUMMA")
                            ordVAT = .GetOrdinal("fVAT")
                            While .Read()
                                summa = .GetDecimal(ordSumm)
                                ' Only VAT types '1' and '2' build up list VAT, and only for lines
                                ' with a non-zero sum whose fVAT bit is set. Every line's sum goes
                                ' into SummaOfList, whatever its VAT type or bit.
                                If listItem.VATType = "1" OrElse listItem.VATType = "2" Then
                                    If summa <> 0 AndAlso listReader.GetBoolean(ordVAT) Then
                                        listItem.SummaVATOfList += CalcVATAmountByType(summa, listItem.VATType, constVAT, 0)
                                    End If
                                End If
                                listItem.SummaOfList += summa
                            End While
                            ' For MTInvoiceDoc with type '1', the VAT computed above is added on
                            ' top of the line total. For example, at a rate of 20, lines of 600
                            ' and 400 that are both VAT-marked give SummaVATOfList 120 + 80 = 200,
                            ' and SummaOfList 1000 + 200 = 1200.
                            If listItem.DocType = DocumentType.MTInvoiceDoc AndAlso listItem.VATType = "1" Then
                                listItem.SummaOfList += listItem.SummaVATOfList
                            End If
                        End With
                    End Using
                Next
            End With
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Returns the VAT part of NewSumma for a VAT type. Type '1' charges ConstVAT percent on top of
    ''' the amount. Types '2' and '5' take the VAT out of an amount that already includes it. Any
    ''' other type gives 0. For example, with ConstVAT 20 and NewSumma 1200, type '1' gives 240 and
    ''' type '2' gives 1200 * 20 / 120 = 200. Every branch passes its result through RoundAs(2).
    ''' </summary>
    Private Function CalcVATAmountByType(NewSumma As Decimal, VATType As String, ConstVAT As Decimal, VATIncluded As Decimal) As Decimal
        Select Case VATType
            Case "1"
                Return (NewSumma * ConstVAT / 100).RoundAs(2)
            Case "2"
                Return (NewSumma * ConstVAT / (100 + ConstVAT)).RoundAs(2)
            Case "5"
                ' Under the Georgia localization, type '5' uses VATIncluded as the percentage
                ' instead; otherwise it falls back to the type '2' formula. The caller in this
                ' class sends only '1' or '2', so this branch is not reached from here.
                If SettingsHelper.Localization = Localizations.Georgia Then
                    Return (NewSumma * VATIncluded / 100).RoundAs(2)
                End If
                Return (NewSumma * ConstVAT / (100 + ConstVAT)).RoundAs(2)
            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' Finds material document rows whose quantity differs from the quantity recorded for the same
    ''' base and row id in MTHI. It returns the document date and number with the item id and code.
    ''' H sums MTHI quantities per base and row. For operations 'K' and 'M' only lines with fDBCR =
    ''' 0 count; for any other operation every line counts. Five list tables are probed, and a row
    ''' is reported when any list that has a matching row disagrees with H.
    ''' </summary>
    Public Function GetListOfMTQuantityIntegrity() As List(Of ListOfQuantityIntegrity)
        Dim ordDate, ordDocNum, ordL1MTID, ordL2MTID, ordL3MTID, ordL4ItemID, ordL5MTID As Integer
        Dim result As New List(Of ListOfQuantityIntegrity)
        Dim item As ListOfQuantityIntegrity
        Using cmd As New SqlCommand
            cmd.Connection = myBOS.Connection()
            cmd.CommandTimeout = 3600
            ' For example, MTHI lines of 3 and 2 for one base and row give H.fQTY 5, so an
            ' MTEXPENSELIST row there with fQUANTITY 4 is reported. MTCOMPLECTATIONLIST is joined
            ' only for fITEMTYPE '1', and its item id comes from fITEMID rather than fMTID. The
            ' INNER JOIN drops MTHI groups whose base has no DOCUMENTS row.
            cmd.CommandText = "WITH H AS (     SELECT fBASE, fROWID, SUM(fQTY) AS fQTY     FROM MTHI     WHERE (fOP = 'K' AND fDBCR = 0) OR           (fOP = 'M' AND fDBCR = 0) OR           (fOP <> 'K' AND            fOP <> 'M')     GROUP BY fBASE, fROWID ) SELECT D.fDATE, D.fDOCNUM, L1.fMTID AS fL1MTID , L2.fMTID AS fL2MTID, L3.fMTID AS fL3MTID , L4.fITEMID AS fL4ITEMID, L5.fMTID AS fL5MTID FROM H INNER JOIN DOCUMENTS AS D     ON (D.fISN = H.fBASE) LEFT OUTER JOIN MTEXPENSELIST AS L1     ON (L1.fISN = H.fBASE AND L1.fROWID = H.fROWID) LEFT OUTER JOIN MTINCOMELIST AS L2     ON (L2.fISN = H.fBASE AND L2.fROWID = H.fROWID) LEFT OUTER JOIN MTMOVELIST AS L3     ON (L3.fISN = H.fBASE AND L3.fROWID = H.fROWID) LEFT OUTER JOIN MTCOMPLECTATIONLIST AS L4     ON (L4.fISN = H.fBASE AND L4.fROWID = H.fROWID AND L4.fITEMTYPE = '1') LEFT OUTER JOIN MTINCOMEREMLIST AS L5     ON (L5.fISN = H.fBASE AND L5.fROWID = H.fROWID) WHERE (L1.fQUANTITY IS NOT NULL AND L1.fQUANTITY <> H.fQTY)    OR (L2.fQUANTITY IS NOT NULL AND L2.fQUANTITY <> H.fQTY)    OR (L3.fQUANTITY IS NOT NULL AND L3.fQUANTITY <> H.fQTY)    OR (L4.fQUANTITY IS NOT NULL AND L4.fQUANTITY <> H.fQTY)    OR (L5.fQUANTITY IS NOT NULL AND L5.fQUANTITY <> H.fQTY) "
            Using reader As SqlDataReader = cmd.ExecuteReader()
                With reader
                    ordDate = .GetOrdinal("fDATE")
                    ordDocNum = .GetOrdinal("fDOCNUM")
                    ordL1MTID = .GetOrdinal("fL1MTID")
                    ordL2MTID = .GetOrdinal("fL2MTID")
                    ordL3MTID = .GetOrdinal("fL3MTID")
                    ordL4ItemID = .GetOrdinal("fL4ITEMID")
                    ordL5MTID = .GetOrdinal("fL5MTID")
                    While .Read()
                        item = New ListOfQuantityIntegrity
                        With item
                            .DocDate = reader.GetDateTime(ordDate)
                            .DocNum = reader.GetString(ordDocNum)
                            ' The item id is taken from the first list that joined, in the order
                            ' L5, L4, L1, L2, L3. The WHERE ensures that at least one list joined
                            ' with a non-null quantity, and L3 is read without a NULL test as the
                            ' last choice.
                            If reader.IsDBNull(ordL5MTID) Then
                                If reader.IsDBNull(ordL4ItemID) Then
                                    If reader.IsDBNull(ordL1MTID) Then
                                        If reader.IsDBNull(ordL2MTID) Then
                                            .ItemId = reader.GetInt32(ordL3MTID)
                                        Else
                                            .ItemId = reader.GetInt32(ordL2MTID)
                                        End If
                                    Else
                                        .ItemId = reader.GetInt32(ordL1MTID)
                                    End If
                                Else
                                    .ItemId = reader.GetInt32(ordL4ItemID)
                                End If
                            Else
                                .ItemId = reader.GetInt32(ordL5MTID)
                            End If
                        End With
                        result.Add(item)
                    End While
                End With
            End Using
        End Using
        ' Codes are resolved after the reader is disposed, so the cache lookup never overlaps the
        ' open reader. It uses one materials-cache call per reported row, with True as the second
        ' argument.
        For Each quantityItem As ListOfQuantityIntegrity In result
            quantityItem.ItemCode = myBOS.Cache.Materials().GetMaterialByID(quantityItem.ItemId, True).MTCode
        Next
        Return result
    End Function

    ''' <summary>
    ''' Runs the same check as the material version, over QWHI and only the expense, income and move
    ''' lists. Operation 'QWM' counts only its fDBCR = 0 lines, and any other operation counts all
    ''' lines. The item id comes from L1, then L2, then L3. Codes are resolved from the materials
    ''' cache after the reader closes.
    ''' </summary>
    Public Function GetListOfQWQuantityIntegrity() As List(Of ListOfQuantityIntegrity)
        Dim ordDate, ordDocNum, ordL1MTID, ordL2MTID, ordL3MTID As Integer
        Dim result As New List(Of ListOfQuantityIntegrity)
        Dim item As ListOfQuantityIntegrity
        Using cmd As New SqlCommand
            cmd.Connection = myBOS.Connection()
            cmd.CommandTimeout = 3600
            ' For example, two QWHI lines of 4 and 1 for one base and row give H.fQTY 5, so an
            ' MTINCOMELIST row with fQUANTITY 6 there is reported. A base with no DOCUMENTS row is
            ' dropped by the INNER JOIN.
            cmd.CommandText = "WITH H AS (     SELECT fBASE, fROWID, SUM(fQTY) AS fQTY     FROM QWHI     WHERE (fOP = 'QWM' AND fDBCR = 0) OR           fOP <> 'QWM'     GROUP BY fBASE, fROWID ) SELECT D.fDATE, D.fDOCNUM, L1.fMTID AS fL1MTID , L2.fMTID AS fL2MTID, L3.fMTID AS fL3MTID FROM H INNER JOIN DOCUMENTS AS D     ON (D.fISN = H.fBASE) LEFT OUTER JOIN MTEXPENSELIST AS L1     ON (L1.fISN = H.fBASE AND L1.fROWID = H.fROWID) LEFT OUTER JOIN MTINCOMELIST AS L2     ON (L2.fISN = H.fBASE AND L2.fROWID = H.fROWID) LEFT OUTER JOIN MTMOVELIST AS L3     ON (L3.fISN = H.fBASE AND L3.fROWID = H.fROWID) WHERE (L1.fQUANTITY IS NOT NULL AND L1.fQUANTITY <> H.fQTY)    OR (L2.fQUANTITY IS NOT NULL AND L2.fQUANTITY <> H.fQTY)    OR (L3.fQUANTITY IS NOT NULL AND L3.fQUANTITY <> H.fQTY) "
            Using reader As SqlDataReader = cmd.ExecuteReader()
                With reader
                    ordDate = .GetOrdinal("fDATE")
                    ordDocNum = .GetOrdinal("fDOCNUM")
                    ordL1MTID = .GetOrdinal("fL1MTID")
                    ordL2MTID = .GetOrdinal("fL2MTID")
                    ordL3MTID = .GetOrdinal("fL3MTID")
                    While .Read()
                        item = New ListOfQuantityIntegrity
                        With item
                            .DocDate = reader.GetDateTime(ordDate)
                            .DocNum = reader.GetString(ordDocNum)
                            If reader.IsDBNull(ordL1MTID) Then
                                If reader.IsDBNull(ordL2MTID) Then
                                    .ItemId = reader.GetInt32(ordL3MTID)
                                Else
                                    .ItemId = reader.GetInt32(ordL2MTID)
                                End If
                            Else
                                .ItemId = reader.GetInt32(ordL1MTID)
                            End If
                        End With
                        result.Add(item)
                    End While
                End With
            End Using
        End Using
        For Each quantityItem As ListOfQuantityIntegrity In result
            quantityItem.ItemCode = myBOS.Cache.Materials().GetMaterialByID(quantityItem.ItemId, True).MTCode
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns WFEESHOLDS rows that reference a table code missing from WTABELS, or an account that
    ''' is missing from CHARTOFACC or is not a leaf. Blank codes are exempt from both tests. Tabel
    ''' and Acc hold the looked-up codes and are '' when the lookup failed, so comparing them with
    ''' TabCode and AccCode shows which reference broke.
    ''' </summary>
    Public Function GetListOfWFeesHoldsIntegrity() As List(Of WFeesHoldsIntegrity)
        Dim ordCode, ordType, ordTabCode, ordTabel, ordAccCode, ordAcc, ordLeaf As Integer
        Dim result As New List(Of WFeesHoldsIntegrity)
        Dim item As WFeesHoldsIntegrity
        Using cmd As New SqlCommand
            cmd.Connection = myBOS.Connection()
            cmd.CommandTimeout = 3600
            cmd.CommandText = "SELECT WFH.fCODE, WFH.fTYPE, WFH.fTABCODE, IsNull(TAB.fCODE, '') AS fTABEL      , WFH.fACCCODE, IsNull(ACC.fACC, '') AS fACC, ACC.fLEAF FROM WFEESHOLDS AS WFH LEFT OUTER JOIN WTABELS AS TAB   ON WFH.fTABCODE = TAB.fCODE LEFT OUTER JOIN CHARTOFACC AS ACC   ON WFH.fACCCODE = ACC.fACC WHERE (WFH.fTABCODE <> '' AND TAB.fCODE IS NULL) OR       (WFH.fACCCODE <> '' AND (ACC.fACC IS NULL OR ACC.fLEAF = 0)) "
            Using reader As SqlDataReader = cmd.ExecuteReader()
                With reader
                    ordCode = .GetOrdinal("fCODE")
                    ordType = .GetOrdinal("fTYPE")
                    ordTabCode = .GetOrdinal("fTABCODE")
                    ordTabel = .GetOrdinal("fTABEL")
                    ordAccCode = .GetOrdinal("fACCCODE")
                    ordAcc = .GetOrdinal("fACC")
                    ordLeaf = .GetOrdinal("fLEAF")
                    While .Read()
                        item = New WFeesHoldsIntegrity
                        With item
                            .Code = reader.GetString(ordCode)
                            .Type = reader.GetString(ordType)
                            .TabCode = reader.GetString(ordTabCode)
                            .Tabel = reader.GetString(ordTabel)
                            .AccCode = reader.GetString(ordAccCode)
                            .Acc = reader.GetString(ordAcc)
                            ' Leaf stays False when the account is missing. An empty Acc beside a
                            ' non-blank AccCode marks that case, as distinct from an account that
                            ' exists but is not a leaf.
                            If Not reader.IsDBNull(ordLeaf) Then
                                .Leaf = reader.GetBoolean(ordLeaf)
                            End If
                        End With
                        result.Add(item)
                    End While
                End With
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Returns WENTRIES rows with at least one broken reference. The cases are: a non-blank table
    ''' code with no WTABELS row; a non-blank fACC or fACCCORR that is missing from the chart or is
    ''' not a leaf; a partner id other than -1 with no PARTNERS row; or, for fFEEHOLD values that
    ''' pass the list condition, a missing operation or base document. Looked-up codes, including
    ''' the employee code, come back as '' when missing.
    ''' </summary>
    Public Function GetListOfWEntriesIntegrity() As List(Of WEntriesIntegrity)
        Dim ordDate, ordFeeHold, ordEmplCode, ordTabCode, ordTabel, ordAcc, ordAccCode, ordAccLeaf, ordAccCorr, ordAccCorrCode, ordAccCorrLeaf, ordPartID, ordPartIDCor, ordPartCode, ordPartCodeCor, ordOpISN, ordISN, ordBase, ordBaseISN As Integer
        Dim result As New List(Of WEntriesIntegrity)
        Dim item As WEntriesIntegrity
        Using cmd As New SqlCommand
            cmd.Connection = myBOS.Connection()
            cmd.CommandTimeout = 3600
            ' A partner id of -1 means no partner, so such rows never count as dangling. The
            ' fee/hold condition comes from CreateListCondition on '- 904 905 911 906 989 951'.
            ' Only rows that pass it are checked against DOCUMENTS, and there both fOPISN and
            ' fBASE must resolve.
            cmd.CommandText = "SELECT WE.fDATE, WE.fFEEHOLD, IsNull(E.fEMPLCODE, '') AS fEMPLCODE , WE.fTABCODE, IsNull(T.fCODE, '') AS fTABEL , WE.fACC, IsNull(A1.fACC, '') AS fACCCODE, A1.fLEAF AS fACCLEAF , WE.fACCCORR, IsNull(A2.fACC, '') AS fACCCORRCODE, A2.fLEAF AS fACCCORRLEAF , WE.fOPISN, D1.fISN, WE.fBASE, D2.fISN AS fBASEISN , WE.fPARTID, IsNull(PART1.fPARTCODE, '' ) AS fPARTCODE , WE.fPARTIDCOR, IsNull(PART2.fPARTCODE, '' ) AS fPARTCODECOR FROM WENTRIES AS WE LEFT OUTER JOIN WTABELS AS T   ON WE.fTABCODE = T.fCODE LEFT OUTER JOIN CHARTOFACC AS A1   ON WE.fACC = A1.fACC LEFT OUTER JOIN CHARTOFACC AS A2   ON WE.fACCCORR = A2.fACC LEFT OUTER JOIN DOCUMENTS AS D1   ON WE.fOPISN = D1.fISN LEFT OUTER JOIN DOCUMENTS AS D2   ON WE.fBASE = D2.fISN LEFT OUTER JOIN EMPLOYEES AS E   ON WE.fEMPLID = E.fEMPLID LEFT OUTER JOIN PARTNERS AS PART1   ON WE.fPARTID = PART1.fPARTID LEFT OUTER JOIN PARTNERS AS PART2   ON WE.fPARTIDCOR = PART2.fPARTID WHERE (WE.fTABCODE <> '' AND T.fCODE IS NULL)    OR (WE.fACC <> '' AND (A1.fACC IS NULL OR A1.fLEAF = 0))    OR (WE.fACCCORR <> '' AND (A2.fACC IS NULL OR A2.fLEAF = 0))    OR (WE.fPARTID <> -1 AND PART1.fPARTID IS NULL)    OR (WE.fPARTIDCOR <> -1 AND PART2.fPARTID IS NULL)    OR (" & "- 904 905 911 906 989 951".CreateListCondition("WE.fFEEHOLD", " ", False) & "       AND (D1.fISN IS NULL OR D2.fISN IS NULL)) "
            Using reader As SqlDataReader = cmd.ExecuteReader()
                With reader
                    ordDate = .GetOrdinal("fDATE")
                    ordFeeHold = .GetOrdinal("fFEEHOLD")
                    ordEmplCode = .GetOrdinal("fEMPLCODE")
                    ordTabCode = .GetOrdinal("fTABCODE")
                    ordTabel = .GetOrdinal("fTABEL")
                    ordAcc = .GetOrdinal("fACC")
                    ordAccCode = .GetOrdinal("fACCCODE")
                    ordAccLeaf = .GetOrdinal("fACCLEAF")
                    ordAccCorr = .GetOrdinal("fACCCORR")
                    ordAccCorrCode = .GetOrdinal("fACCCORRCODE")
                    ordAccCorrLeaf = .GetOrdinal("fACCCORRLEAF")
                    ordPartID = .GetOrdinal("fPARTID")
                    ordPartIDCor = .GetOrdinal("fPARTIDCOR")
                    ordPartCode = .GetOrdinal("fPARTCODE")
                    ordPartCodeCor = .GetOrdinal("fPARTCODECOR")
                    ordOpISN = .GetOrdinal("fOPISN")
                    ordISN = .GetOrdinal("fISN")
                    ordBase = .GetOrdinal("fBASE")
                    ordBaseISN = .GetOrdinal("fBASEISN")
                    While .Read()
                        item = New WEntriesIntegrity
                        With item
                            .EntryDate = reader.GetDateTime(ordDate)
                            .FeeHold = reader.GetString(ordFeeHold)
                            .EmplCode = reader.GetString(ordEmplCode)
                            .TabCode = reader.GetString(ordTabCode)
                            .Tabel = reader.GetString(ordTabel)
                            .Acc = reader.GetString(ordAcc)
                            .AccCode = reader.GetString(ordAccCode)
                            ' fACCLEAF and fACCCORRLEAF are not wrapped in IsNull. A missing
                            ' account leaves AccLeaf or AccCorrLeaf False, and AccCode or
                            ' AccCorrCode is '' then.
                            If Not reader.IsDBNull(ordAccLeaf) Then
                                .AccLeaf = reader.GetBoolean(ordAccLeaf)
                            End If
                            .AccCorr = reader.GetString(ordAccCorr)
                            .AccCorrCode = reader.GetString(ordAccCorrCode)
                            If Not reader.IsDBNull(ordAccCorrLeaf) Then
                                .AccCorrLeaf = reader.GetBoolean(ordAccCorrLeaf)
                            End If
                            .PartID = reader.GetInt32(ordPartID)
                            .PartIDCor = reader.GetInt32(ordPartIDCor)
                            .PartCode = reader.GetString(ordPartCode)
                            .PartCodeCor = reader.GetString(ordPartCodeCor)
                            .OpISN = reader.GetGuid(ordOpISN)
                            ' ISN and BaseISN are set only when the DOCUMENTS lookups for fOPISN
                            ' and fBASE succeed. OpISN and Base always keep the stored values, so
                            ' a pair that differs, or a lookup field left at its default, points
                            ' at a missing document.
                            If Not reader.IsDBNull(ordISN) Then
                                .ISN = reader.GetGuid(ordISN)
                            End If
                            .Base = reader.GetGuid(ordBase)
                            If Not reader.IsDBNull(ordBaseISN) Then
                                .BaseISN = reader.GetGuid(ordBaseISN)
                            End If
                        End With
                        result.Add(item)
                    End While
                End With
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Returns every employee, with each referenced code next to the code found in its lookup
    ''' table. This covers position, profession, salary account, the four location columns, country
    ''' and partner. The SQL applies no filter. A lookup miss shows as '' in the found-code field
    ''' beside a non-blank stored value. Deciding which pairs are errors is left to the caller.
    ''' </summary>
    Public Function GetListOfWEmployeesIntegrity() As List(Of WEmployeesIntegrity)
        Dim ordEmplCode, ordSex, ordWgContract, ordIdDocType, ordPosition, ordPosCode, ordProfession, ordProfCode, ordSalaryAcc, ordPartID, ordPartCode, ordAcc, ordLeaf, ordRegion1, ordReg1Code, ordCommune1, ordCom1Code, ordRegion2, ordReg2Code, ordCommune2, ordCom2Code, ordLocality, ordLocCode, ordCountry, ordCountryCode As Integer
        Dim result As New List(Of WEmployeesIntegrity)
        Dim item As WEmployeesIntegrity
        Using cmd As New SqlCommand
            cmd.Connection = myBOS.Connection()
            cmd.CommandTimeout = 3600
            ' LOCATIONS is joined five times, once per location column, and each join matches on
            ' fCODE alone. ACC.fLEAF is the only looked-up column not wrapped in IsNull.
            cmd.CommandText = "SELECT EMP.fEMPLCODE, EMP.fSEX, EMP.fWGCONTRACT, EMP.fIDDOCTYPE , EMP.fPOSITION, IsNull(POS.fCODE, '') AS fPOSCODE , EMP.fPROFESSION, IsNull(PROF.fCODE, '') AS fPROFCODE , EMP.fSALARYACC, IsNull(ACC.fACC, '') AS fACC, ACC.fLEAF , EMP.fREGION1, IsNull(REG1.fCODE, '') AS fREG1CODE , EMP.fCOMMUNE1, IsNull(COM1.fCODE, '') AS fCOM1CODE , EMP.fREGION2, IsNull(REG2.fCODE, '') AS fREG2CODE , EMP.fCOMMUNE2, IsNull(COM2.fCODE, '') AS fCOM2CODE , EMP.fLOCALITY, IsNull(LOC.fCODE, '') AS fLOCCODE , EMP.fCOUNTRY2, IsNull(CTR.fCODE, '') AS fCOUNTRYCODE , EMP.fPARTID, IsNull(PART.fPARTCODE, '' ) AS fPARTCODE FROM EMPLOYEES AS EMP LEFT OUTER JOIN POSITIONS AS POS   ON EMP.fPOSITION = POS.fCODE LEFT OUTER JOIN PROFESSIONS AS PROF   ON EMP.fPROFESSION = PROF.fCODE LEFT OUTER JOIN CHARTOFACC AS ACC   ON EMP.fSALARYACC = ACC.fACC LEFT OUTER JOIN LOCATIONS AS REG1   ON EMP.fREGION1 = REG1.fCODE LEFT OUTER JOIN LOCATIONS AS COM1   ON EMP.fCOMMUNE1 = COM1.fCODE LEFT OUTER JOIN LOCATIONS AS REG2   ON EMP.fREGION2 = REG2.fCODE LEFT OUTER JOIN LOCATIONS AS COM2   ON EMP.fCOMMUNE2 = COM2.fCODE LEFT OUTER JOIN LOCATIONS AS LOC   ON EMP.fLOCALITY = LOC.fCODE LEFT OUTER JOIN COUNTRIES AS CTR   ON EMP.fCOUNTRY2 = CTR.fCODE LEFT OUTER JOIN PARTNERS AS PART   ON EMP.fPARTID = PART.fPARTID  "
            Using reader As SqlDataReader = cmd.ExecuteReader()
                With reader
                    ordEmplCode = .GetOrdinal("fEMPLCODE")
                    ordSex = .GetOrdinal("fSEX")
                    ordWgContract = .GetOrdinal("fWGCONTRACT")
                    ordIdDocType = .GetOrdinal("fIDDOCTYPE")
                    ordPosition = .GetOrdinal("fPOSITION")
                    ordPosCode = .GetOrdinal("fPOSCODE")
                    ordProfession = .GetOrdinal("fPROFESSION")
                    ordProfCode = .GetOrdinal("fPROFCODE")
                    ordSalaryAcc = .GetOrdinal("fSALARYACC")
                    ordAcc = .GetOrdinal("fACC")
                    ordPartID = .GetOrdinal("fPARTID")
                    ordPartCode = .GetOrdinal("fPARTCODE")
                    ordLeaf = .GetOrdinal("fLEAF")
                    ordRegion1 = .GetOrdinal("fREGION1")
                    ordReg1Code = .GetOrdinal("fREG1CODE")
                    ordCommune1 = .GetOrdinal("fCOMMUNE1")
                    ordCom1Code = .GetOrdinal("fCOM1CODE")
                    ordRegion2 = .GetOrdinal("fREGION2")
                    ordReg2Code = .GetOrdinal("fREG2CODE")
                    ordCommune2 = .GetOrdinal("fCOMMUNE2")
                    ordCom2Code = .GetOrdinal("fCOM2CODE")
                    ordLocality = .GetOrdinal("fLOCALITY")
                    ordLocCode = .GetOrdinal("fLOCCODE")
                    ordCountry = .GetOrdinal("fCOUNTRY2")
                    ordCountryCode = .GetOrdinal("fCOUNTRYCODE")
                    While .Read()
                        item = New WEmployeesIntegrity
                        With item
                            .EmplCode = reader.GetString(ordEmplCode)
                            .Sex = reader.GetString(ordSex)
                            .WgContract = reader.GetString(ordWgContract)
                            .IdDocType = reader.GetString(ordIdDocType)
                            .Position = reader.GetString(ordPosition)
                            .PosCode = reader.GetString(ordPosCode)
                            .Profession = reader.GetString(ordProfession)
                            .ProfCode = reader.GetString(ordProfCode)
                            .SalaryAcc = reader.GetString(ordSalaryAcc)
                            .Acc = reader.GetString(ordAcc)
                            ' Leaf stays False when the salary account is missing. An empty Acc
                            ' beside a non-blank SalaryAcc marks that case.
                            If Not reader.IsDBNull(ordLeaf) Then
                                .Leaf = reader.GetBoolean(ordLeaf)
                            End If
                            .PartID = reader.GetInt32(ordPartID)
                            .PartCode = reader.GetString(ordPartCode)
                            .Region1 = reader.GetString(ordRegion1)
                            .Reg1Code = reader.GetString(ordReg1Code)
                            .Commune1 = reader.GetString(ordCommune1)
                            .Com1Code = reader.GetString(ordCom1Code)
                            .Region2 = reader.GetString(ordRegion2)
                            .Reg2Code = reader.GetString(ordReg2Code)
                            .Commune2 = reader.GetString(ordCommune2)
                            .Com2Code = reader.GetString(ordCom2Code)
                            .Locality = reader.GetString(ordLocality)
                            .LocCode = reader.GetString(ordLocCode)
                            .Country = reader.GetString(ordCountry)
                            .CountryCode = reader.GetString(ordCountryCode)
                        End With
                        result.Add(item)
                    End While
                End With
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Returns the ids, in date order, of non-deleted documents whose type passes the condition
    ''' built from the six WG_ document types and that have no row at all in WGDOCSLIST.
    ''' </summary>
    Public Function GetListOfEmptyWGDocsListIntegrity() As List(Of Guid)
        Dim ordISN As Integer
        Dim result As New List(Of Guid)
        Using cmd As New SqlCommand
            With cmd
                .Connection = myBOS.Connection()
                .CommandTimeout = 3600
                ' SQL Server requires ORDER BY columns to appear in the select list when DISTINCT
                ' is used, which is why fDATE is selected though only fISN is read.
                .CommandText = " SELECT DISTINCT D.fISN, D.fDATE  FROM DOCUMENTS AS D    LEFT OUTER JOIN WGDOCSLIST AS L                 ON (D.fISN = L.fISN)  WHERE L.fISN IS NULL " & ("+ " & DocumentType.WG_ConstFeeHoldDoc & " " & DocumentType.WG_AutoFeeHoldDoc & " " & DocumentType.WG_VacationCalcDoc & " " & DocumentType.WG_SocBenefitCalcDoc & " " & DocumentType.WG_VacCompensationDoc & " " & DocumentType.WG_PaymentDoc).CreateListCondition("D.fDOCTYPE", " ", True) & "    AND NOT D.fDOCSTATE = " & DocumentState.Deleted & " ORDER BY D.fDATE "
                Using reader As SqlDataReader = .ExecuteReader()
                    With reader
                        ordISN = .GetOrdinal("fISN")
                        While .Read()
                            result.Add(.GetGuid(ordISN))
                        End While
                    End With
                End Using
            End With
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Checks each inventory number created through a 'PUR' operation. The checks cover its
    ''' fPARTACC account, the partner of its base document, and the fBALACC, fDEPACC and fEXPACC
    ''' accounts of the purchase movement. Only rows with some broken reference come back. Each
    ''' lookup result is then encoded so that a single field shows whether the reference was blank,
    ''' missing or found.
    ''' </summary>
    Public Function getFAInvNumIntegrity() As List(Of ListOfFAInvNumIntegrity)
        Dim ordInvNumCode, ordInvPartID, ordPartAccInv, ordInvBalAcc, ordInvDepAcc, ordInvExpAcc, ordPartID, ordAcc, ordLeaf, ordBalAcc, ordBalLeaf, ordDepAcc, ordDepLeaf, ordExpAcc, ordExpLeaf As Integer
        Dim result As New List(Of ListOfFAInvNumIntegrity)
        Dim item As ListOfFAInvNumIntegrity
        Using cmd As New SqlCommand
            cmd.Connection = myBOS.Connection()
            cmd.CommandTimeout = 3600
            ' The three INNER JOINs drop inventory numbers that have no base document, no 'PUR'
            ' operation or no movement row. An inventory number with several such movement rows
            ' appears once per row. Blank account codes and partner id -1 are exempt from the
            ' WHERE tests.
            cmd.CommandText = " SELECT INV.fINVNUMCODE, DOC.fPARTID AS fINVPARTID, INV.fPARTACC , MOV.fBALACC AS fINVBALACC, MOV.fDEPACC AS fINVDEPACC, MOV.fEXPACC AS fINVEXPACC , PART.fPARTID, ACC.fACC, ACC.fLEAF, BALACC.fACC AS fBALACC , BALACC.fLEAF AS fBALLEAF, DEPACC.fACC AS fDEPACC, DEPACC.fLEAF AS fDEPLEAF , EXPACC.fACC AS fEXPACC, EXPACC.fLEAF AS fEXPLEAF  FROM FAINVNUM AS INV         INNER JOIN DOCUMENTS AS DOC                 ON (DOC.fISN = INV.fBASE)         INNER JOIN FAOPERATIONS AS OPER                 ON (OPER.fISN = DOC.fISN AND OPER.fOP = 'PUR')         INNER JOIN FAMOVELIST AS MOV                 ON (MOV.fOPID = OPER.fOPID)    LEFT OUTER JOIN PARTNERS AS PART                 ON (DOC.fPARTID = PART.fPARTID)    LEFT OUTER JOIN CHARTOFACC AS ACC                 ON (INV.fPARTACC = ACC.fACC)    LEFT OUTER JOIN CHARTOFACC AS BALACC                 ON (MOV.fBALACC = BALACC.fACC)    LEFT OUTER JOIN CHARTOFACC AS DEPACC                 ON (MOV.fDEPACC = DEPACC.fACC)    LEFT OUTER JOIN CHARTOFACC AS EXPACC                 ON (MOV.fEXPACC = EXPACC.fACC)  WHERE (INV.fPARTACC <> '' AND (ACC.fACC IS NULL OR ACC.fLEAF = 0))     OR (DOC.fPARTID <> -1 AND PART.fPARTID IS NULL)     OR (MOV.fBALACC <> '' AND (BALACC.fACC IS NULL OR BALACC.fLEAF = 0))     OR (MOV.fDEPACC <> '' AND (DEPACC.fACC IS NULL OR DEPACC.fLEAF = 0))     OR (MOV.fEXPACC <> '' AND (EXPACC.fACC IS NULL OR EXPACC.fLEAF = 0)) "
            Using reader As SqlDataReader = cmd.ExecuteReader()
                With reader
                    ordInvNumCode = .GetOrdinal("fINVNUMCODE")
                    ordInvPartID = .GetOrdinal("fINVPARTID")
                    ordPartAccInv = .GetOrdinal("fPARTACC")
                    ordInvBalAcc = .GetOrdinal("fINVBALACC")
                    ordInvDepAcc = .GetOrdinal("fINVDEPACC")
                    ordInvExpAcc = .GetOrdinal("fINVEXPACC")
                    ordPartID = .GetOrdinal("fPARTID")
                    ordAcc = .GetOrdinal("fACC")
                    ordLeaf = .GetOrdinal("fLEAF")
                    ordBalAcc = .GetOrdinal("fBALACC")
                    ordBalLeaf = .GetOrdinal("fBALLEAF")
                    ordDepAcc = .GetOrdinal("fDEPACC")
                    ordDepLeaf = .GetOrdinal("fDEPLEAF")
                    ordExpAcc = .GetOrdinal("fEXPACC")
                    ordExpLeaf = .GetOrdinal("fEXPLEAF")
                End With
                While reader.Read()
                    item = New ListOfFAInvNumIntegrity
                    With item
                        .InvNumCode = reader.GetString(ordInvNumCode)
                        .InvPartId = reader.GetInt32(ordInvPartID)
                        .InvPartAcc = reader.GetString(ordPartAccInv)
                        .InvBalAcc = reader.GetString(ordInvBalAcc)
                        .InvDepAcc = reader.GetString(ordInvDepAcc)
                        .InvExpAcc = reader.GetString(ordInvExpAcc)
                        ' PartId is -1 when the document has no partner (stored -1). It is -2 when
                        ' a stored partner id is missing from PARTNERS. Otherwise it is the found
                        ' id.
                        If reader.IsDBNull(ordPartID) Then
                            If .InvPartId = -1 Then
                                .PartId = -1
                            Else
                                .PartId = -2
                            End If
                        Else
                            .PartId = reader.GetInt32(ordPartID)
                        End If
                        ' Each account uses the same encoding: '' when the stored code is blank,
                        ' 'ERR' when a non-blank code is missing from the chart, and otherwise the
                        ' found code with its leaf flag. For example, a stored code that matches
                        ' no chart row gives 'ERR' with the leaf left False.
                        If reader.IsDBNull(ordAcc) Then
                            If String.IsNullOrWhiteSpace(.InvPartAcc) Then
                                .PartAcc = ""
                            Else
                                .PartAcc = "ERR"
                            End If
                        Else
                            .PartAcc = reader.GetString(ordAcc)
                            .PartAccLeaf = reader.GetBoolean(ordLeaf)
                        End If
                        If reader.IsDBNull(ordBalAcc) Then
                            If String.IsNullOrWhiteSpace(.InvBalAcc) Then
                                .BalAcc = ""
                            Else
                                .BalAcc = "ERR"
                            End If
                        Else
                            .BalAcc = reader.GetString(ordBalAcc)
                            .BalAccLeaf = reader.GetBoolean(ordBalLeaf)
                        End If
                        If reader.IsDBNull(ordDepAcc) Then
                            If String.IsNullOrWhiteSpace(.InvDepAcc) Then
                                .DepAcc = ""
                            Else
                                .DepAcc = "ERR"
                            End If
                        Else
                            .DepAcc = reader.GetString(ordDepAcc)
                            .DepAccLeaf = reader.GetBoolean(ordDepLeaf)
                        End If
                        If reader.IsDBNull(ordExpAcc) Then
                            If String.IsNullOrWhiteSpace(.InvExpAcc) Then
                                .ExpAcc = ""
                            Else
                                .ExpAcc = "ERR"
                            End If
                        Else
                            .ExpAcc = reader.GetString(ordExpAcc)
                            .ExpAccLeaf = reader.GetBoolean(ordExpLeaf)
                        End If
                    End With
                    result.Add(item)
                End While
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Returns FATYPES rows whose non-blank fBALACC or fDEPACC is missing from the chart or is not
    ''' a leaf. The IsNull flags record a missing account and leave BalLeaf or DepLeaf False in that
    ''' case, so the flag has to be read before the leaf value.
    ''' </summary>
    Public Function getFATypesIntegrity() As List(Of ListOfFaTypesIntegrity)
        Dim ordBalAcc, ordBalLeaf, ordDepAcc, ordDepLeaf, ordCode As Integer
        Dim item As ListOfFaTypesIntegrity
        Dim result As New List(Of ListOfFaTypesIntegrity)
        Using cmd As New SqlCommand
            cmd.Connection = myBOS.Connection()
            cmd.CommandTimeout = 3600
            ' A row comes back when either account fails, so the other account in the same row may
            ' be fine. Its own IsNull and leaf flags show which one failed.
            cmd.CommandText = " SELECT T.fCODE, T.fBALACC, T.fDEPACC, C1.fLEAF AS fBALLEAF, C2.fLEAF AS fDEPLEAF  FROM FATYPES AS T    LEFT OUTER JOIN CHARTOFACC AS C1                 ON (T.fBALACC = C1.fACC)    LEFT OUTER JOIN CHARTOFACC AS C2                 ON (T.fDEPACC = C2.fACC)  WHERE (T.fBALACC <> '' AND C1.fLEAF IS NULL) OR (T.fBALACC <> '' AND C1.fLEAF = 0)     OR (T.fDEPACC <> '' AND C2.fLEAF IS NULL) OR (T.fDEPACC <> '' AND C2.fLEAF = 0) "
            Using reader As SqlDataReader = cmd.ExecuteReader()
                With reader
                    ordBalAcc = .GetOrdinal("fBALACC")
                    ordBalLeaf = .GetOrdinal("fBALLEAF")
                    ordDepAcc = .GetOrdinal("fDEPACC")
                    ordDepLeaf = .GetOrdinal("fDEPLEAF")
                    ordCode = .GetOrdinal("fCODE")
                End With
                While reader.Read()
                    item = New ListOfFaTypesIntegrity
                    With item
                        .BalAcc = reader.GetString(ordBalAcc)
                        .DepAcc = reader.GetString(ordDepAcc)
                        .Code = reader.GetString(ordCode)
                        If reader.IsDBNull(ordBalLeaf) Then
                            .BalLeafIsNull = True
                        Else
                            .BalLeaf = reader.GetBoolean(ordBalLeaf)
                        End If
                        If reader.IsDBNull(ordDepLeaf) Then
                            .DepLeafIsNull = True
                        Else
                            .DepLeaf = reader.GetBoolean(ordDepLeaf)
                        End If
                    End With
                    result.Add(item)
                End While
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Returns FADEPARTMENTS rows with a broken account or employee. That is a non-blank fEXPACC or
    ''' fEXPACCQW that is missing from the chart or is not a leaf, or an fEMPLID other than -1 with
    ''' no EMPLOYEES row. Codes are trimmed. The two accounts carry separate IsNull and leaf flags.
    ''' </summary>
    Public Function getFADepartmentsIntegrity() As List(Of ListOfFADepartmentsIntegrity)
        Dim ordExpAcc, ordLeaf, ordCode, ordExpAccQW, ordLeafQW, ordEmplID, ordCaption As Integer
        Dim item As ListOfFADepartmentsIntegrity
        Dim result As New List(Of ListOfFADepartmentsIntegrity)
        Using cmd As New SqlCommand
            cmd.Connection = myBOS.Connection()
            cmd.CommandTimeout = 3600
            cmd.CommandText = " SELECT D.fEMPLID, D.fCODE, D.fEXPACC, D.fEXPACCQW, C1.fLEAF, C2.fLEAF AS fLEAFQW, E.fCAPTION  FROM FADEPARTMENTS AS D    LEFT OUTER JOIN CHARTOFACC AS C1 ON D.fEXPACC   = C1.fACC    LEFT OUTER JOIN CHARTOFACC AS C2 ON D.fEXPACCQW = C2.fACC    LEFT OUTER JOIN EMPLOYEES  AS E  ON D.fEMPLID = E.fEMPLID  WHERE (D.fEXPACC   <> '' AND C1.fLEAF = 0) OR (D.fEXPACC   <> '' AND C1.fLEAF IS NULL)     OR (D.fEXPACCQW <> '' AND C2.fLEAF = 0) OR (D.fEXPACCQW <> '' AND C2.fLEAF IS NULL)     OR (D.fEMPLID <> -1 AND E.fCAPTION IS NULL) "
            Using reader As SqlDataReader = cmd.ExecuteReader()
                With reader
                    ordExpAcc = .GetOrdinal("fEXPACC")
                    ordLeaf = .GetOrdinal("fLEAF")
                    ordCode = .GetOrdinal("fCODE")
                    ordExpAccQW = .GetOrdinal("fEXPACCQW")
                    ordLeafQW = .GetOrdinal("fLEAFQW")
                    ordEmplID = .GetOrdinal("fEMPLID")
                    ordCaption = .GetOrdinal("fCAPTION")
                End With
                While reader.Read()
                    item = New ListOfFADepartmentsIntegrity
                    With item
                        .ExpAcc = reader.GetString(ordExpAcc).Trim()
                        .ExpAccQW = reader.GetString(ordExpAccQW).Trim()
                        .Code = reader.GetString(ordCode).Trim()
                        .EmplID = reader.GetInt32(ordEmplID)
                        ' Caption is set to the literal text "Null" when no employee matched, so a
                        ' missing employee is shown as a visible marker instead of an empty
                        ' caption.
                        If reader.IsDBNull(ordCaption) Then
                            .Caption = "Null"
                        Else
                            .Caption = reader.GetString(ordCaption).Trim()
                        End If
                        If reader.IsDBNull(ordLeaf) Then
                            .LeafIsNull = True
                        Else
                            .Leaf = reader.GetBoolean(ordLeaf)
                        End If
                        If reader.IsDBNull(ordLeafQW) Then
                            .LeafQWIsNull = True
                        Else
                            .LeafQW = reader.GetBoolean(ordLeafQW)
                        End If
                    End With
                    result.Add(item)
                End While
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Compares each FAREST row with the latest operation dates derived from the fixed-asset
    ''' tables, and checks its references. MOV, CALC_FIN, CALC_TAX and AMT give, per inventory
    ''' number, the latest date of movements, of calculations whose fin or tax data changed, and of
    ''' AMT list rows. A row is returned when a stored date differs, when its department, employee
    ''' or an account dangles, or when fSTATE fails the state condition.
    ''' </summary>
    Public Function getFARestIntegrity() As List(Of ListOfFARestIntegrity)
        Dim ordInvNumCode, ordRestMoveLastDate, ordDepart, ordEmplIDResp, ordRestBalAcc, ordRestDepAcc, ordRestExpAcc, ordRestFinCalcLastDate, ordRestTaxCalcLastDate, ordRestAmtLastDate, ordState, ordMoveLastDate, ordFinCalcLastDate, ordTaxCalcLastDate, ordAmtLastDate, ordDepCode, ordEmplID, ordBalAcc, ordBalAccLeaf, ordDepAcc, ordDepAccLeaf, ordExpAcc, ordExpAccLeaf As Integer
        Dim result As New List(Of ListOfFARestIntegrity)
        Dim item As ListOfFARestIntegrity
        ' Built once and used twice: in the CASE that shows failing states as 'ERR', and as the
        ' last WHERE test.
        Dim stateCondition As String = "- 1 2 3 4".CreateListCondition("REST.fSTATE", " ", False)
        Using cmd As New SqlCommand
            With cmd
                .Connection = myBOS.Connection()
                .CommandTimeout = 3600
                ' CALC_FIN and CALC_TAX ignore 'AMT' operations whose document type is not
                ' FAAMT_AmortisationDoc. The INNER JOINs drop inventory numbers missing from any
                ' of the four CTEs. For example, a FAREST movement date earlier than the latest
                ' movement operation returns the row with both dates filled.
                .CommandText = " WITH    MOV AS    (      SELECT MOV.fINVNUMID, MAX(OPER.fDATE) AS fMOVELASTDATE      FROM FAMOVELIST AS MOV        INNER JOIN FAOPERATIONS AS OPER                ON (MOV.fOPID = OPER.fOPID)      GROUP BY MOV.fINVNUMID    ),    CALC_FIN AS    (      SELECT CALC.fINVNUMID, MAX(OPER.fDATE) AS fFINCALCLASTDATE      FROM FACALCLIST AS CALC        INNER JOIN FAOPERATIONS AS OPER                ON (CALC.fOPID = OPER.fOPID)        INNER JOIN DOCUMENTS AS DOC                ON (DOC.fISN = OPER.fISN)      WHERE CALC.fFINISDATACHANGED = 1        AND NOT (OPER.fOP = 'AMT'          AND DOC.fDOCTYPE <> " & DocumentType.FAAMT_AmortisationDoc & ")      GROUP BY CALC.fINVNUMID    ),    CALC_TAX AS    (      SELECT CALC.fINVNUMID, MAX(OPER.fDATE) AS fTAXCALCLASTDATE      FROM FACALCLIST AS CALC        INNER JOIN FAOPERATIONS AS OPER                ON (CALC.fOPID = OPER.fOPID)        INNER JOIN DOCUMENTS AS DOC                ON (DOC.fISN = OPER.fISN)      WHERE CALC.fTAXISDATACHANGED = 1        AND NOT (OPER.fOP = 'AMT'          AND DOC.fDOCTYPE <> " & DocumentType.FAAMT_AmortisationDoc & ")      GROUP BY CALC.fINVNUMID    ),    AMT AS    (      SELECT AMT.fINVNUMID, MAX(OPER.fDATE) AS fAMTLASTDATE      FROM FAAMTLIST AS AMT        INNER JOIN FAOPERATIONS AS OPER                ON (OPER.fOPID = AMT.fOPID)      GROUP BY AMT.fINVNUMID    )  SELECT INV.fINVNUMCODE, REST.fMOVELASTDATE AS fRESTMOVELASTDATE, REST.fDEPART , REST.fEMPLIDRESP, REST.fBALACC AS fRESTBALACC, REST.fDEPACC AS fRESTDEPACC , REST.fEXPACC AS fRESTEXPACC, REST.fFINCALCLASTDATE AS fRESTFINCALCLASTDATE , REST.fTAXCALCLASTDATE AS fRESTTAXCALCLASTDATE, REST.fAMTLASTDATE AS fRESTAMTLASTDATE , fSTATE = CASE WHEN " & stateCondition & " THEN 'ERR' ELSE REST.fSTATE END , MOV.fMOVELASTDATE, CALC_FIN.fFINCALCLASTDATE, CALC_TAX.fTAXCALCLASTDATE , AMT.fAMTLASTDATE, DEP.fCODE AS fDEPCODE, EMPL.fEMPLID , BACC.fACC AS fBALACC, BACC.fLEAF AS fBALACCLEAF , DACC.fACC AS fDEPACC, DACC.fLEAF AS fDEPACCLEAF , EACC.fACC AS fEXPACC, EACC.fLEAF AS fEXPACCLEAF  FROM FAINVNUM AS INV         INNER JOIN FAREST AS REST                 ON (INV.fINVNUMID = REST.fINVNUMID)         INNER JOIN MOV                 ON (REST.fINVNUMID = MOV.fINVNUMID)         INNER JOIN CALC_FIN                 ON (REST.fINVNUMID = CALC_FIN.fINVNUMID)         INNER JOIN CALC_TAX                 ON (REST.fINVNUMID = CALC_TAX.fINVNUMID)         INNER JOIN AMT                 ON (REST.fINVNUMID = AMT.fINVNUMID)    LEFT OUTER JOIN FADEPARTMENTS AS DEP                 ON (REST.fDEPART = DEP.fCODE)    LEFT OUTER JOIN EMPLOYEES AS EMPL                 ON (REST.fEMPLIDRESP = EMPL.fEMPLID)    LEFT OUTER JOIN CHARTOFACC AS BACC                 ON (REST.fBALACC = BACC.fACC)    LEFT OUTER JOIN CHARTOFACC AS DACC                 ON (REST.fDEPACC = DACC.fACC)    LEFT OUTER JOIN CHARTOFACC AS EACC                 ON (REST.fEXPACC = EACC.fACC)  WHERE REST.fMOVELASTDATE <> MOV.fMOVELASTDATE OR REST.fAMTLASTDATE <> AMT.fAMTLASTDATE     OR REST.fFINCALCLASTDATE <> CALC_FIN.fFINCALCLASTDATE     OR REST.fTAXCALCLASTDATE <> CALC_TAX.fTAXCALCLASTDATE     OR (REST.fDEPART <> '' AND DEP.fCODE IS NULL)     OR (REST.fEMPLIDRESP <> -1 AND EMPL.fEMPLID IS NULL)     OR (REST.fBALACC <> '' AND (BACC.fACC IS NULL OR BACC.fLEAF = 0))     OR (REST.fDEPACC <> '' AND (DACC.fACC IS NULL OR DACC.fLEAF = 0))     OR (REST.fEXPACC <> '' AND (EACC.fACC IS NULL OR EACC.fLEAF = 0))     OR " & stateCondition
                Using reader As SqlDataReader = .ExecuteReader()
                    With reader
                        ordInvNumCode = .GetOrdinal("fINVNUMCODE")
                        ordRestMoveLastDate = .GetOrdinal("fRESTMOVELASTDATE")
                        ordDepart = .GetOrdinal("fDEPART")
                        ordEmplIDResp = .GetOrdinal("fEMPLIDRESP")
                        ordRestBalAcc = .GetOrdinal("fRESTBALACC")
                        ordRestDepAcc = .GetOrdinal("fRESTDEPACC")
                        ordRestExpAcc = .GetOrdinal("fRESTEXPACC")
                        ordRestFinCalcLastDate = .GetOrdinal("fRESTFINCALCLASTDATE")
                        ordRestTaxCalcLastDate = .GetOrdinal("fRESTTAXCALCLASTDATE")
                        ordRestAmtLastDate = .GetOrdinal("fRESTAMTLASTDATE")
                        ordState = .GetOrdinal("fSTATE")
                        ordMoveLastDate = .GetOrdinal("fMOVELASTDATE")
                        ordFinCalcLastDate = .GetOrdinal("fFINCALCLASTDATE")
                        ordTaxCalcLastDate = .GetOrdinal("fTAXCALCLASTDATE")
                        ordAmtLastDate = .GetOrdinal("fAMTLASTDATE")
                        ordDepCode = .GetOrdinal("fDEPCODE")
                        ordEmplID = .GetOrdinal("fEMPLID")
                        ordBalAcc = .GetOrdinal("fBALACC")
                        ordBalAccLeaf = .GetOrdinal("fBALACCLEAF")
                        ordDepAcc = .GetOrdinal("fDEPACC")
                        ordDepAccLeaf = .GetOrdinal("fDEPACCLEAF")
                        ordExpAcc = .GetOrdinal("fEXPACC")
                        ordExpAccLeaf = .GetOrdinal("fEXPACCLEAF")
                    End With
                    While reader.Read()
                        item = New ListOfFARestIntegrity
                        With item
                            .InvNumCode = reader.GetString(ordInvNumCode)
                            .RestMoveLastDate = reader.GetDateTime(ordRestMoveLastDate)
                            .RestDepart = reader.GetString(ordDepart)
                            .EmplIdResp = reader.GetInt32(ordEmplIDResp)
                            .RestBalAcc = reader.GetString(ordRestBalAcc)
                            .RestDepAcc = reader.GetString(ordRestDepAcc)
                            .RestExpAcc = reader.GetString(ordRestExpAcc)
                            .RestFinCalcLastDate = reader.GetDateTime(ordRestFinCalcLastDate)
                            .RestTaxCalcLastDate = reader.GetDateTime(ordRestTaxCalcLastDate)
                            .RestAmtLastDate = reader.GetDateTime(ordRestAmtLastDate)
                            ' State is 'ERR' when the stored state fails the condition, and the
                            ' stored value otherwise.
                            .State = reader.GetString(ordState)
                            .MoveLastDate = reader.GetDateTime(ordMoveLastDate)
                            .FinCalcLastDate = reader.GetDateTime(ordFinCalcLastDate)
                            .TaxCalcLastDate = reader.GetDateTime(ordTaxCalcLastDate)
                            .AmtLastDate = reader.GetDateTime(ordAmtLastDate)
                            ' Depart becomes 'ERR' only for a non-blank department with no
                            ' FADEPARTMENTS row. EmplId becomes -2 only for an id other than -1
                            ' with no employee. Otherwise they keep '' and -1.
                            If reader.IsDBNull(ordDepCode) AndAlso Not String.IsNullOrWhiteSpace(.RestDepart) Then
                                .Depart = "ERR"
                            End If
                            If reader.IsDBNull(ordEmplID) AndAlso .EmplIdResp <> -1 Then
                                .EmplId = -2
                            End If
                            ' For each account, 'ERR' marks a non-blank code that is missing from
                            ' the chart. When the account is found, only its leaf flag is copied
                            ' and the account field stays ''.
                            If reader.IsDBNull(ordBalAcc) Then
                                If Not String.IsNullOrWhiteSpace(.RestBalAcc) Then
                                    .BalAcc = "ERR"
                                End If
                            Else
                                .BalAccLeaf = reader.GetBoolean(ordBalAccLeaf)
                            End If
                            If reader.IsDBNull(ordDepAcc) Then
                                If Not String.IsNullOrWhiteSpace(.RestDepAcc) Then
                                    .DepAcc = "ERR"
                                End If
                            Else
                                .DepAccLeaf = reader.GetBoolean(ordDepAccLeaf)
                            End If
                            If reader.IsDBNull(ordExpAcc) Then
                                If Not String.IsNullOrWhiteSpace(.RestExpAcc) Then
                                    .ExpAcc = "ERR"
                                End If
                            Else
                                .ExpAccLeaf = reader.GetBoolean(ordExpAccLeaf)
                            End If
                        End With
                        result.Add(item)
                    End While
                End Using
            End With
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Returns every FAOPERATIONS row with its document's date, order number and type, and with the
    ''' lookups of its in and out departments and responsible employees. Missing lookups come back
    ''' as '' for departments and -1 for employees. The caller can then compare OperDepartIn with
    ''' DepartIn, OperEmplIdRespIn with EmplIdRespIn, and likewise for the out side.
    ''' </summary>
    Public Function getFAOperIntegrityList() As List(Of ListOfFAOperIntegrity)
        Dim ordISN, ordOperDate, ordOperOrderNum, ordOp, ordOpID, ordDocDate, ordDocOrderNum, ordDocType, ordDepartIn, ordDepartOut, ordEmplIDRespIn, ordEmplIDRespOut, ordDepIn, ordDepOut, ordEmplIDIn, ordEmplIDOut As Integer
        Dim result As New List(Of ListOfFAOperIntegrity)
        Dim item As ListOfFAOperIntegrity
        Using cmd As New SqlCommand
            cmd.Connection = myBOS.Connection()
            cmd.CommandTimeout = 3600
            cmd.CommandText = " SELECT OPER.fISN, OPER.fDATE AS fOPERDATE, OPER.fORDERNUM AS fOPERORDERNUM , OPER.fOP, OPER.fOPID, OPER.fDEPARTIN, OPER.fEMPLIDRESPIN, OPER.fDEPARTOUT , OPER.fEMPLIDRESPOUT, DOC.fDATE AS fDOCDATE, DOC.fORDERNUM AS fDOCORDERNUM , DOC.fDOCTYPE , IsNull(DEPIN.fCODE, '') AS fDEPIN , IsNull(DEPOUT.fCODE, '') AS fDEPOUT , IsNull(EMPLIN.fEMPLID, -1) AS fEMPLIDIN , IsNull(EMPLOUT.fEMPLID, -1) AS fEMPLIDOUT  FROM FAOPERATIONS AS OPER    LEFT OUTER JOIN DOCUMENTS AS DOC                 ON (OPER.fISN = DOC.fISN)    LEFT OUTER JOIN FADEPARTMENTS AS DEPIN                 ON (OPER.fDEPARTIN = DEPIN.fCODE)    LEFT OUTER JOIN FADEPARTMENTS AS DEPOUT                 ON (OPER.fDEPARTOUT = DEPOUT.fCODE)    LEFT OUTER JOIN EMPLOYEES AS EMPLIN                 ON (OPER.fEMPLIDRESPIN = EMPLIN.fEMPLID)    LEFT OUTER JOIN EMPLOYEES AS EMPLOUT                 ON (OPER.fEMPLIDRESPOUT = EMPLOUT.fEMPLID) "
            Using reader As SqlDataReader = cmd.ExecuteReader()
                With reader
                    ordISN = .GetOrdinal("fISN")
                    ordOperDate = .GetOrdinal("fOPERDATE")
                    ordOperOrderNum = .GetOrdinal("fOPERORDERNUM")
                    ordOp = .GetOrdinal("fOP")
                    ordOpID = .GetOrdinal("fOPID")
                    ordDocDate = .GetOrdinal("fDOCDATE")
                    ordDocOrderNum = .GetOrdinal("fDOCORDERNUM")
                    ordDocType = .GetOrdinal("fDOCTYPE")
                    ordDepartIn = .GetOrdinal("fDEPARTIN")
                    ordDepartOut = .GetOrdinal("fDEPARTOUT")
                    ordEmplIDRespIn = .GetOrdinal("fEMPLIDRESPIN")
                    ordEmplIDRespOut = .GetOrdinal("fEMPLIDRESPOUT")
                    ordDepIn = .GetOrdinal("fDEPIN")
                    ordDepOut = .GetOrdinal("fDEPOUT")
                    ordEmplIDIn = .GetOrdinal("fEMPLIDIN")
                    ordEmplIDOut = .GetOrdinal("fEMPLIDOUT")
                End With
                While reader.Read()
                    item = New ListOfFAOperIntegrity
                    With item
                        .ISN = reader.GetGuid(ordISN)
                        .OperDate = reader.GetDateTime(ordOperDate)
                        .OperOrderNum = reader.GetInt32(ordOperOrderNum)
                        .Op = reader.GetString(ordOp)
                        ' fOPID is read with GetInt64, so the column must be bigint.
                        .OpId = reader.GetInt64(ordOpID)
                        ' When no document matched, DocDate stays Nothing and DocOrderNum and
                        ' DocType keep their defaults. DocDate is therefore the marker for a
                        ' missing document.
                        If Not reader.IsDBNull(ordDocDate) Then
                            .DocDate = reader.GetDateTime(ordDocDate)
                            .DocOrderNum = reader.GetInt32(ordDocOrderNum)
                            .DocType = CType(reader.GetByte(ordDocType), DocumentType)
                        End If
                        .OperDepartIn = reader.GetString(ordDepartIn)
                        .OperDepartOut = reader.GetString(ordDepartOut)
                        .OperEmplIdRespIn = reader.GetInt32(ordEmplIDRespIn)
                        .OperEmplIdRespOut = reader.GetInt32(ordEmplIDRespOut)
                        .DepartIn = reader.GetString(ordDepIn)
                        .DepartOut = reader.GetString(ordDepOut)
                        .EmplIdRespIn = reader.GetInt32(ordEmplIDIn)
                        .EmplIdRespOut = reader.GetInt32(ordEmplIDOut)
                    End With
                    result.Add(item)
                End While
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Finds inventory numbers where the summed fFINBALSUM minus the summed fFINDEPSUM is negative,
    ''' or where the same difference for the tax figures is negative, or where a summed useful life
    ''' is negative. For example, fFINBALSUM totalling 1000 against fFINDEPSUM totalling 1200 gives
    ''' FinRem -200, and the number is reported.
    ''' </summary>
    Public Function getFASumsIntegrityList() As List(Of ListOfFASumsIntegrity)
        Dim ordInvNumCode, ordFinRem, ordTaxRem, ordFinUsefulLife, ordTaxUsefulLife As Integer
        Dim result As New List(Of ListOfFASumsIntegrity)
        Dim item As ListOfFASumsIntegrity
        Using cmd As New SqlCommand
            cmd.Connection = myBOS.Connection()
            cmd.CommandTimeout = 3600
            ' The INNER JOINs drop inventory numbers missing from FACALCLIST or FAAMTLIST, so only
            ' numbers that have both calculations and AMT rows are checked.
            cmd.CommandText = " WITH    CALC AS    (      SELECT fINVNUMID      , SUM(fFINBALSUM) AS fFINBALSUM, SUM(fFINUSEFULLIFE) AS fFINUSEFULLIFE      , SUM(fTAXBALSUM) AS fTAXBALSUM, SUM(fTAXUSEFULLIFE) AS fTAXUSEFULLIFE      FROM FACALCLIST      GROUP BY fINVNUMID    ),    AMT AS    (      SELECT fINVNUMID      , SUM(fFINDEPSUM) AS fFINDEPSUM      , SUM(fTAXDEPSUM) AS fTAXDEPSUM      FROM FAAMTLIST AS AMT      GROUP BY fINVNUMID    )  SELECT INV.fINVNUMCODE , (CALC.fFINBALSUM - AMT.fFINDEPSUM) AS fFINREM , (CALC.fTAXBALSUM - AMT.fTAXDEPSUM) AS fTAXREM , CALC.fFINUSEFULLIFE , CALC.fTAXUSEFULLIFE  FROM FAINVNUM AS INV    INNER JOIN CALC            ON (CALC.fINVNUMID = INV.fINVNUMID)    INNER JOIN AMT            ON (AMT.fINVNUMID = INV.fINVNUMID)  WHERE (CALC.fFINBALSUM - AMT.fFINDEPSUM) < 0     OR (CALC.fTAXBALSUM - AMT.fTAXDEPSUM) < 0     OR fFINUSEFULLIFE < 0     OR fTAXUSEFULLIFE < 0 "
            Using reader As SqlDataReader = cmd.ExecuteReader()
                With reader
                    ordInvNumCode = .GetOrdinal("fINVNUMCODE")
                    ordFinRem = .GetOrdinal("fFINREM")
                    ordTaxRem = .GetOrdinal("fTAXREM")
                    ordFinUsefulLife = .GetOrdinal("fFINUSEFULLIFE")
                    ordTaxUsefulLife = .GetOrdinal("fTAXUSEFULLIFE")
                End With
                While reader.Read()
                    item = New ListOfFASumsIntegrity
                    item.InvNumCode = reader.GetString(ordInvNumCode)
                    item.FinRem = reader.GetDecimal(ordFinRem)
                    item.TaxRem = reader.GetDecimal(ordTaxRem)
                    ' The useful-life sums arrive as int and are narrowed with CShort. A sum
                    ' outside the Short range throws OverflowException here.
                    item.FinUsefulLife = CShort(reader.GetInt32(ordFinUsefulLife))
                    item.TaxUsefulLife = CShort(reader.GetInt32(ordTaxUsefulLife))
                    result.Add(item)
                End While
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Returns FAMOVELIST rows whose non-blank fBALACC, fDEPACC or fEXPACC is missing from the
    ''' chart or is not a leaf, together with the document id and the inventory number code. The
    ''' INNER JOINs keep only rows whose operation, document and inventory number all exist.
    ''' </summary>
    Public Function getFAMoveListIntegrityList() As List(Of ListOfFAMoveListIntegrity)
        Dim ordISN, ordInvNumCode, ordBalAcc, ordBalLeaf, ordDepAcc, ordDepLeaf, ordExpAcc, ordExpLeaf As Integer
        Dim item As ListOfFAMoveListIntegrity
        Dim result As New List(Of ListOfFAMoveListIntegrity)
        Using cmd As New SqlCommand
            cmd.Connection = myBOS.Connection()
            cmd.CommandTimeout = 3600
            cmd.CommandText = " SELECT DOC.fISN, INV.fINVNUMCODE, M.fBALACC, M.fDEPACC, M.fEXPACC , C1.fLEAF AS BALLEAF, C2.fLEAF AS DEPLEAF, C3.fLEAF AS EXPLEAF  FROM FAMOVELIST AS M    INNER JOIN FAOPERATIONS  AS O ON (M.fOPID = O.fOPID)    INNER JOIN DOCUMENTS AS DOC ON (DOC.fISN = O.fISN)    INNER JOIN FAINVNUM AS INV ON (INV.fINVNUMID = M.fINVNUMID)    LEFT OUTER JOIN CHARTOFACC AS C1 ON (M.fBALACC = C1.fACC)    LEFT OUTER JOIN CHARTOFACC AS C2 ON (M.fDEPACC = C2.fACC)    LEFT OUTER JOIN CHARTOFACC AS C3 ON (M.fEXPACC = C3.fACC)  WHERE (M.fBALACC <> '' AND C1.fLEAF = 0) OR (M.fBALACC <> '' AND C1.fLEAF IS NULL)     OR (M.fDEPACC <> '' AND C2.fLEAF = 0) OR (M.fDEPACC <> '' AND C2.fLEAF IS NULL)     OR (M.fEXPACC <> '' AND C3.fLEAF = 0) OR (M.fEXPACC <> '' AND C3.fLEAF IS NULL) "
            Using reader As SqlDataReader = cmd.ExecuteReader()
                With reader
                    ordISN = .GetOrdinal("fISN")
                    ordInvNumCode = .GetOrdinal("fINVNUMCODE")
                    ordBalAcc = .GetOrdinal("fBALACC")
                    ordBalLeaf = .GetOrdinal("BALLEAF")
                    ordDepAcc = .GetOrdinal("fDEPACC")
                    ordDepLeaf = .GetOrdinal("DEPLEAF")
                    ordExpAcc = .GetOrdinal("fEXPACC")
                    ordExpLeaf = .GetOrdinal("EXPLEAF")
                End With
                While reader.Read()
                    item = New ListOfFAMoveListIntegrity
                    With item
                        .ISN = reader.GetGuid(ordISN)
                        .InvNumCode = reader.GetString(ordInvNumCode)
                        .BalAcc = reader.GetString(ordBalAcc).Trim()
                        ' A NULL leaf sets NotExist. IsLeaf then keeps its default True, so
                        ' testing IsLeaf alone never reports a missing account as a non-leaf.
                        If reader.IsDBNull(ordBalLeaf) Then
                            .BalAccNotExist = True
                        Else
                            .BalAccIsLeaf = reader.GetBoolean(ordBalLeaf)
                        End If
                        .DepAcc = reader.GetString(ordDepAcc).Trim()
                        If reader.IsDBNull(ordDepLeaf) Then
                            .DepAccNotExist = True
                        Else
                            .DepAccIsLeaf = reader.GetBoolean(ordDepLeaf)
                        End If
                        .ExpAcc = reader.GetString(ordExpAcc).Trim()
                        If reader.IsDBNull(ordExpLeaf) Then
                            .ExpAccNotExist = True
                        Else
                            .ExpAccIsLeaf = reader.GetBoolean(ordExpLeaf)
                        End If
                    End With
                    result.Add(item)
                End While
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Returns FAAMTLIST rows outside 'OFF' operations and FAOFF_WriteOffDoc documents whose
    ''' expense account is missing or not a leaf, or whose employee or department has no matching
    ''' row. Each reference gets its own NotExist flag, and the account also gets a leaf flag.
    ''' </summary>
    Public Function getFAAMTListIntegrityList() As List(Of ListOfFAAMTListIntegrity)
        Dim ordISN, ordOp, ordInvNumCode, ordExpAcc, ordExpLeaf, ordDepart, ordEmplIDResp, ordCode, ordEmplID As Integer
        Dim item As ListOfFAAMTListIntegrity
        Dim result As New List(Of ListOfFAAMTListIntegrity)
        Using cmd As New SqlCommand
            cmd.Connection = myBOS.Connection()
            cmd.CommandTimeout = 3600
            ' Unlike the other fixed-asset checks, this WHERE has no blank-code exemption. Any
            ' unmatched account, employee id or department code qualifies, including -1 and ''.
            cmd.CommandText = " SELECT DOC.fISN, INV.fINVNUMCODE, M.fEXPACC, M.fDEPART, M.fEMPLIDRESP , C.fLEAF AS EXPLEAF, E.fEMPLID, D.fCODE, O.fOP  FROM FAAMTLIST AS M    INNER JOIN FAOPERATIONS  AS O ON (M.fOPID = O.fOPID)    INNER JOIN DOCUMENTS AS DOC ON (DOC.fISN = O.fISN)    INNER JOIN FAINVNUM AS INV ON (INV.fINVNUMID = M.fINVNUMID)    LEFT OUTER JOIN CHARTOFACC    AS C ON (M.fEXPACC = C.fACC)    LEFT OUTER JOIN EMPLOYEES     AS E ON (M.fEMPLIDRESP = E.fEMPLID)    LEFT OUTER JOIN FADEPARTMENTS AS D ON (M.fDEPART = D.fCODE)  WHERE O.fOP <> 'OFF'    AND DOC.fDOCTYPE <> " & DocumentType.FAOFF_WriteOffDoc & "    AND (C.fLEAF = 0 OR C.fLEAF IS NULL         OR E.fEMPLID IS NULL         OR D.fCODE IS NULL) "
            Using reader As SqlDataReader = cmd.ExecuteReader()
                With reader
                    ordISN = .GetOrdinal("fISN")
                    ordInvNumCode = .GetOrdinal("fINVNUMCODE")
                    ordOp = .GetOrdinal("fOP")
                    ordExpAcc = .GetOrdinal("fEXPACC")
                    ordExpLeaf = .GetOrdinal("EXPLEAF")
                    ordDepart = .GetOrdinal("fDEPART")
                    ordEmplIDResp = .GetOrdinal("fEMPLIDRESP")
                    ordCode = .GetOrdinal("fCODE")
                    ordEmplID = .GetOrdinal("fEMPLID")
                End With
                While reader.Read()
                    item = New ListOfFAAMTListIntegrity
                    With item
                        .ISN = reader.GetGuid(ordISN)
                        .OpCode = reader.GetString(ordOp)
                        .InvNumCode = reader.GetString(ordInvNumCode)
                        ' EmployeeID keeps the stored id, and EmployeeNotExist records that its
                        ' lookup failed.
                        .EmployeeID = reader.GetInt32(ordEmplIDResp)
                        If reader.IsDBNull(ordEmplID) Then
                            .EmployeeNotExist = True
                        End If
                        .DepartmentCode = reader.GetString(ordDepart).Trim()
                        If reader.IsDBNull(ordCode) Then
                            .DepartmentNotExist = True
                        End If
                        .ExpAcc = reader.GetString(ordExpAcc).Trim()
                        If reader.IsDBNull(ordExpLeaf) Then
                            .ExpAccNotExist = True
                        Else
                            .ExpAccIsLeaf = reader.GetBoolean(ordExpLeaf)
                        End If
                    End With
                    result.Add(item)
                End While
            End Using
        End Using
        Return result
    End Function

#Region " Types "

#Region " Diagnostics "
#Region " List Of ACCREST Integrity "
    ''' <summary>
    ''' Класс содержит данные для получения из базы о не корректных данных для сверки остатков
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class ListOfAccRestIntegrity
        ''' <summary>
        ''' Set by the balance check when the account has no chart row. AccType and the other chart
        ''' fields then keep their defaults.
        ''' </summary>
        Public AccCodeNotExistInCOA As Boolean = False, AccCode As String = ""
        ''' <summary>
        ''' Read without a NULL test, so the key must be present on the ENTRIES or ACCREST side.
        ''' </summary>
        Public PartID As Integer
        Public CurrCode As String = ""
        Public Analytic1Code As String = "", Analytic2Code As String = ""

        ''' <summary>
        ''' Chart attributes of the account, filled only when it exists in the chart.
        ''' </summary>
        Public AccType As String = "", AccLeaf As Boolean, AccIdent As Boolean
        Public AccAnalytic1 As Boolean, AccAnalytic2 As Boolean
        Public AccCurrString As String = ""

        ''' <summary>
        ''' The NotExist flags are set only for references whose lookup returned NULL. A blank
        ''' analytic code never sets its flag.
        ''' </summary>
        Public PartIDNotExistInPartners As Boolean = False
        Public PartCode As String = ""
        Public Analytic1CodeNotExist As Boolean = False, Analytic2CodeNotExist As Boolean = False

        ''' <summary>
        ''' Balances come from ACCREST and turnovers from ENTRIES, each in currency (Curr) and NCC
        ''' form. A side with no source row reads as 0.
        ''' </summary>
        Public InitRemCurr As Decimal = 0D, InitRemNCC As Decimal = 0D
        Public RemCurr As Decimal = 0D, RemNCC As Decimal = 0D
        Public SummTurnOverDbCurr As Decimal = 0D, SummTurnOverCrCurr As Decimal = 0D
        Public SummTurnOverDbNCC As Decimal = 0D, SummTurnOverCrNCC As Decimal = 0D
    End Class

#End Region

#Region " List Of ENTRIES Integrity "
    ''' <summary>
    ''' Класс содержит данные для получения из базы о не корректных данных проводок
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class ListOfEntriesIntegrity
        ''' <summary>
        ''' Flags for the account and its correspondent. When one is set, that side's chart fields
        ''' hold only defaults.
        ''' </summary>
        Public AccCodeNotExistInCOA As Boolean = False, AccCodeCorNotExistInCOA As Boolean = False
        ''' <summary>
        ''' Key and side of the entry line. DbCr holds the fDBCR bit.
        ''' </summary>
        Public [Date] As Date, [Base] As Guid, Trans As Short, DbCr As Boolean
        Public AccCode As String = "", PartID As Integer
        Public CurrCode As String = ""
        Public AccCodeCor As String = "", PartIDCor As Integer
        Public CurrCodeCor As String = ""

        Public AccLeaf As Boolean, AccIdent As Boolean, AccOffBalance As Boolean, AccType As String = ""
        Public AccCurrString As String = ""
        Public AccLeafCor As Boolean, AccIdentCor As Boolean, AccOffBalanceCor As Boolean, AccTypeCor As String = ""
        Public AccCurrStringCor As String = ""
        Public AccAnalytic1 As Boolean, AccAnalytic2 As Boolean, AccAnalytic1Cor As Boolean, AccAnalytic2Cor As Boolean

        Public PartIDNotExistInPartners As Boolean = False, PartIDCorNotExistInPartners As Boolean = False
        Public PartCode As String = "", PartCodeCor As String = ""
        Public Analytic1Code As String = "", Analytic2Code As String = "", Analytic1CodeCor As String = "", Analytic2CodeCor As String = ""
        Public Analytic1CodeNotExist As Boolean = False, Analytic2CodeNotExist As Boolean = False
        Public Analytic1CodeCorNotExist As Boolean = False, Analytic2CodeCorNotExist As Boolean = False
        ''' <summary>
        ''' Stays 0 when the base document was not found. The draft check never fills it.
        ''' </summary>
        Public DocType As Byte = 0
    End Class
#End Region

#Region " List Of DOCUMENTS Integrity "
    ''' <summary>
    ''' Класс содержит данные для получения из базы о не корректных данных документов
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class ListOfDocumentsIntegrity
        Public [Date] As Date, ISN As Guid, OrderNum As Integer, DocNum As String = ""
        ''' <summary>
        ''' Nothing when the document has no base.
        ''' </summary>
        Public BaseISN As Guid?
        ''' <summary>
        ''' Set only when an ENTRIES line with fTRANS = 1 and fDBCR = 1 exists for this document.
        ''' </summary>
        Public EntriesBase As Guid?
        Public DocType As Byte = 0, DocTypeName As String = ""
        ''' <summary>
        ''' Set only when a DRAFTENTRIES line with fTRANS = 1 exists for this document.
        ''' </summary>
        Public DraftEntriesBase As Guid?
        Public fDocState As Byte
    End Class

    ''' <summary>
    ''' Класс содержит данные для получения из базы о не корректных данных документов
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class ListOfDocumentsOrderNumIntegrity
        Public [Date] As Date, OrderNum As Integer, OrderNumCount As Integer
    End Class

#End Region

#Region " List Of SERVICES Integrity "
    ''' <summary>
    ''' Класс содержит данные для получения из базы о не корректных данных услуг
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class ListOfServicesIntegrity
        Public ServCode As String = ""
        Public AccCodeNotExistInCOA As Boolean = False, AccCode As String = ""
        Public AccLeaf As Boolean
        Public CurrCode As String = ""
    End Class

#End Region

#Region " List Of ACCOUNTSINBANK Integrity "
    ''' <summary>
    ''' Класс содержит данные для получения из базы о не корректных данных расчётных счетов 
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class ListOfAccInBankIntegrity
        ''' <summary>
        ''' The bank row's own fACCOUNT, kept apart from the chart account in AccCode.
        ''' </summary>
        Public SettlAcc As String = ""
        Public AccCodeNotExistInCOA As Boolean = False, AccCode As String = ""
        Public AccLeaf As Boolean
        Public CurrCode As String = ""
    End Class

#End Region

#Region " List Of CASHES Integrity "
    ''' <summary> 
    ''' Класс содержит данные для получения из базы о не корректных данных счетов КАССА
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class ListOfCashesIntegrity
        Public CashCode As String = ""
        Public AccCodeNotExistInCOA As Boolean = False, AccCode As String = ""
        Public AccLeaf As Boolean
        Public CurrCode As String = ""
    End Class

#End Region

#Region " List Of MTCOMPLECT Integrity "
    ''' <summary> 
    ''' Класс содержит данные для получения из базы о не корректных данных таблицы "Комплектация МТ"
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class ListOfMTComplectIntegrity
        Public MTDestID As Integer, MTSourceID As Integer
        Public Type As String = ""
        ''' <summary>
        ''' True on every item returned by the complect check, because its SQL keeps only missing
        ''' sources.
        ''' </summary>
        Public SourceDoesNotExistInMTOrServ As Boolean = False
    End Class

#End Region

#Region " List Of SALES Integrity "
    ''' <summary> 
    ''' Класс содержит данные для получения из базы о не корректных данных таблицы "Ведомость на реализацию"
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class ListOfSalesIntegrity
        Public PartyBase As Guid
        Public PartyRow As Integer
        Public Storage As String
        Public ItemType As String
        Public ItemId As Integer
        ''' <summary>
        ''' True when no PARTIES row matched both party keys.
        ''' </summary>
        Public PartyNotExist As Boolean = False
    End Class

#End Region

#Region " List Of MTHI And SALES Integrity "
    ''' <summary> 
    ''' Класс содержит данные для получения из базы о не корректных данных таблиц "Прочий приход/расход МТ" и "Ведомость на реализацию"
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class ListOfMTHISalesIntegrity
        ''' <summary>
        ''' Totals from MTHI for one base, row and material.
        ''' </summary>
        Public H_Base As Guid, H_RowCount As Integer, H_TotalQty As Decimal = 0D, H_TotalCostSumm As Decimal = 0D, H_TotalSumm As Decimal = 0D, H_TotalCurSumm As Decimal = 0D
        ''' <summary>
        ''' Totals from SALES for the same base and row. They keep their defaults when no SALES
        ''' group matched.
        ''' </summary>
        Public S_Base As Guid, S_RowCount As Integer, S_TotalQty As Decimal = 0D, S_TotalCostSumm As Decimal = 0D, S_TotalSumm As Decimal = 0D, S_TotalCurSumm As Decimal = 0D
        Public MTCode As String = ""
    End Class

#End Region

#Region " List Of MTLists And SALES Integrity "
    ''' <summary> 
    ''' Класс содержит данные для получения из базы о не корректных данных таблиц списочных документов расхода МТ и "Ведомость на реализацию"
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class ListOfMTListsSalesIntegrity
        Public [ISN] As Guid
        Public Base As Guid
        Public ItemType As String
        Public ItemCode As String
        ''' <summary>
        ''' Quantity, Summa1 and the SALES totals are filled only when a SALES group matched.
        ''' </summary>
        Public Quantity As Decimal = 0D
        Public TotalQty As Decimal = 0D
        Public Summa1 As Decimal = 0D
        Public TotalCurSumm As Decimal = 0D
        Public RowCount As Integer
    End Class

    ''' <summary> 
    ''' Класс содержит данные для получения из базы о не корректных суммах и суммах НДС документов
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class ListOfSummaAndSummaVATIntegrity
        Public [ISN] As Guid
        Public DocType As DocumentType
        ''' <summary>
        ''' SummaVAT comes from the document body. SummaVATOfList and SummaOfList are built up from
        ''' MTINVOICELIST rows.
        ''' </summary>
        Public VATType As String = "", SummaVAT As Decimal = 0D, SummaVATOfList As Decimal = 0D
        Public Summa As Decimal = 0D, SummaOfList As Decimal = 0D
        ''' <summary>
        ''' Default 1 is kept unless the document is MTInvoiceDoc.
        ''' </summary>
        Public CurExChng As Decimal = 1D
        Public CourseCount As Decimal = 1D
    End Class
    ''' <summary> 
    '''МТ Класс содержит данные для получения из базы о не корректных количествах в документах
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class ListOfQuantityIntegrity
        Public DocNum As String = ""
        Public DocDate As Date
        Public ItemCode As String = ""
        ''' <summary>
        ''' Filled from the first list that joined. ItemCode is resolved from it later through the
        ''' materials cache.
        ''' </summary>
        Public ItemId As Integer
    End Class
#End Region

#Region " List Of WFEESHOLDS Integrity "
    ''' <summary>
    ''' Класс содержит данные для получения из базы о не корректных данных таблицы "Удержания"
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class WFeesHoldsIntegrity
        Public Code As String = ""
        Public Type As String = ""
        Public TabCode As String = ""
        Public Tabel As String = ""
        Public AccCode As String = ""
        Public Acc As String = ""
        ''' <summary>
        ''' False when the account is missing. Acc is '' in that case.
        ''' </summary>
        Public Leaf As Boolean
    End Class

#End Region

#Region " List Of WENTRIES Integrity "
    ''' <summary>
    ''' Класс содержит данные для получения из базы о не корректных данных таблицы "Проводки начислений по ЗП"
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class WEntriesIntegrity
        Public EntryDate As Date
        Public FeeHold As String = ""
        Public EmplCode As String = ""
        Public TabCode As String = ""
        Public Tabel As String = ""
        Public Acc As String = "", AccCode As String = ""
        Public AccLeaf As Boolean
        Public AccCorr As String = "", AccCorrCode As String = ""
        Public AccCorrLeaf As Boolean
        ''' <summary>
        ''' -1 means no partner. The check reads both ids from every row.
        ''' </summary>
        Public PartID As Integer = -1, PartIDCor As Integer = -1
        Public PartCode As String = "", PartCodeCor As String = ""
        Public OpISN As Guid
        Public ISN As Guid
        Public Base As Guid
        ''' <summary>
        ''' Keep their defaults when the DOCUMENTS lookups failed.
        ''' </summary>
        Public BaseISN As Guid
    End Class

#End Region

#Region " List Of WEMPLOYEES Integrity "
    ''' <summary>
    ''' Класс содержит данные для получения из базы о не корректных данных таблицы "Сотрудники"
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class WEmployeesIntegrity
        Public EmplCode As String = ""
        Public Sex As String = "", WgContract As String = ""
        Public IdDocType As String = ""
        Public Position As String = "", PosCode As String = ""
        Public Profession As String = "", ProfCode As String = ""
        ''' <summary>
        ''' PartID is read from every row. PartCode is '' when the partner was not found.
        ''' </summary>
        Public SalaryAcc As String = "", PartID As Integer = -1, PartCode As String = "", Acc As String = ""
        Public Leaf As Boolean
        Public Region1 As String = "", Reg1Code As String = ""
        Public Commune1 As String = "", Com1Code As String = ""
        Public Region2 As String = "", Reg2Code As String = ""
        Public Commune2 As String = "", Com2Code As String = ""
        Public Locality As String = "", LocCode As String = ""
        Public Country As String = "", CountryCode As String = ""
    End Class

#End Region

#Region " List Of FAOPER Integrity "
    ''' <summary>
    ''' Класс содержит данные для проверки целостности FAOPER
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class ListOfFAOperIntegrity
        Public [ISN] As Guid
        Public OperDate As Date, OperOrderNum As Integer, Op As String = "", OpId As Long
        ''' <summary>
        ''' DocDate stays Nothing when the operation has no document, and the other document fields
        ''' then hold defaults.
        ''' </summary>
        Public DocDate As Date?, DocOrderNum As Integer, DocType As DocumentType
        Public OperDepartIn As String = "", OperDepartOut As String = ""
        Public OperEmplIdRespIn As Integer, OperEmplIdRespOut As Integer
        Public DepartIn As String = "", DepartOut As String = ""
        Public EmplIdRespIn As Integer, EmplIdRespOut As Integer
    End Class

#End Region

#Region "List of FASums Integrity"
    ''' <summary>
    ''' Holds one inventory number whose remaining balance or useful life came out negative. The
    ''' remainders are the summed balances minus summed fFINDEPSUM or fTAXDEPSUM.
    ''' </summary>
    Friend Class ListOfFASumsIntegrity
        Public InvNumCode As String
        Public FinRem As Decimal = 0, TaxRem As Decimal = 0
        Public FinUsefulLife As Short
        Public TaxUsefulLife As Short
    End Class
#End Region
#Region "List of FAMoveList Integrity"
    ''' <summary>
    ''' Each account has its own NotExist flag and leaf flag. IsLeaf defaults to True so that a
    ''' missing account is reported only through NotExist.
    ''' </summary>
    Friend Class ListOfFAMoveListIntegrity
        Public ISN As Guid
        Public InvNumCode As String = ""
        Public BalAcc As String = ""
        Public BalAccNotExist As Boolean = False
        Public BalAccIsLeaf As Boolean = True
        Public DepAcc As String = ""
        Public DepAccNotExist As Boolean = False
        Public DepAccIsLeaf As Boolean = True
        Public ExpAcc As String = ""
        Public ExpAccNotExist As Boolean = False
        Public ExpAccIsLeaf As Boolean = True
    End Class
#End Region
#Region "List of FAAMTList Integrity"
    ''' <summary>
    ''' The department, employee and expense account each carry a NotExist flag. ExpAccIsLeaf
    ''' defaults to True for the same reason as in the movement row type.
    ''' </summary>
    Friend Class ListOfFAAMTListIntegrity
        Public ISN As Guid
        Public OpCode As String = ""
        Public InvNumCode As String = ""
        Public DepartmentCode As String = ""
        Public DepartmentNotExist As Boolean = False
        Public EmployeeID As Integer
        Public EmployeeNotExist As Boolean = False
        Public ExpAcc As String = ""
        Public ExpAccNotExist As Boolean = False
        Public ExpAccIsLeaf As Boolean = True
    End Class
#End Region
#Region "List of FASINVNUM Integrity"
    ''' <summary>
    ''' Проверка целостности для списка инвентарных номеров
    ''' </summary>
    Friend Class ListOfFAInvNumIntegrity
        Public InvNumCode As String = ""
        Public InvPartId As Integer
        Public InvPartAcc As String = ""
        Public InvBalAcc As String = ""
        Public InvDepAcc As String = ""
        Public InvExpAcc As String = ""

        ''' <summary>
        ''' -1 for no partner, -2 for a partner id missing from PARTNERS, otherwise the found id.
        ''' </summary>
        Public PartId As Integer
        ''' <summary>
        ''' Each account field is '' when its code is blank, 'ERR' when the code is missing from the
        ''' chart, and otherwise the found code with its leaf flag.
        ''' </summary>
        Public PartAcc As String = "", PartAccLeaf As Boolean
        Public BalAcc As String = "", BalAccLeaf As Boolean
        Public DepAcc As String = "", DepAccLeaf As Boolean
        Public ExpAcc As String = "", ExpAccLeaf As Boolean
    End Class
#End Region
#Region "List of FARest Integrity"
    ''' <summary>
    ''' Проверка целостности остатков основных средств
    ''' </summary>
    Friend Class ListOfFARestIntegrity
        Public InvNumCode As String = ""
        Public RestMoveLastDate As Date
        Public RestDepart As String = "", EmplIdResp As Integer
        Public RestBalAcc As String = "", RestDepAcc As String = "", RestExpAcc As String = ""
        Public RestFinCalcLastDate As Date, RestTaxCalcLastDate As Date, RestAmtLastDate As Date
        Public State As String = ""

        Public MoveLastDate As Date, FinCalcLastDate As Date, TaxCalcLastDate As Date, AmtLastDate As Date
        ''' <summary>
        ''' Depart is 'ERR' for a missing department. EmplId is -2 for a missing employee and
        ''' otherwise stays -1.
        ''' </summary>
        Public Depart As String = "", EmplId As Integer = -1
        Public BalAcc As String = "", BalAccLeaf As Boolean
        Public DepAcc As String = "", DepAccLeaf As Boolean
        Public ExpAcc As String = "", ExpAccLeaf As Boolean
    End Class
#End Region
#Region "List of FATypes Integrity"
    ''' <summary>
    ''' Проверка целостности справочника типов основных средств
    ''' </summary>
    Friend Class ListOfFaTypesIntegrity
        Public BalAcc As String = ""
        ''' <summary>
        ''' When set, BalLeaf holds only its default. The same applies to DepLeafIsNull and DepLeaf.
        ''' </summary>
        Public BalLeafIsNull As Boolean
        Public BalLeaf As Boolean
        Public DepAcc As String = ""
        Public DepLeafIsNull As Boolean
        Public DepLeaf As Boolean
        Public Code As String = ""
    End Class
#End Region
#Region "List of FADepartments Integrity"
    ''' <summary>
    ''' Проверка целостности справочника подразделений
    ''' </summary>
    Friend Class ListOfFADepartmentsIntegrity
        ''' <summary>
        ''' Caption is the literal "Null" when no employee matched. Each account's IsNull flag takes
        ''' precedence over its leaf value.
        ''' </summary>
        Public ExpAcc As String = "", LeafIsNull As Boolean, Leaf As Boolean, Code As String = "", ExpAccQW As String = ""
        Public LeafQWIsNull As Boolean, LeafQW As Boolean, EmplID As Integer, Caption As String = ""
    End Class
#End Region
#End Region
#End Region
End Class
End Namespace
