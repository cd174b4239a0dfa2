' Collects fixed-asset figures from the accounting database and serves a few related lookups, all
' on the single connection returned by myBOS.Connection(). Two turnover methods read the
' FACALCLIST and FAAMTLIST registers joined to FAOPERATIONS and fill a FATurnByOper. The first
' works per asset with opening and closing balances. The second works per asset group with cost
' movements only. A set of methods reads, checks and seeds the yearly group starting values in
' FAINITVALUES. Other methods load binary columns into byte arrays, count flagged operation rows,
' and map a document type to a print wrapper. In both turnover methods, Calc "1" selects the fFIN…
' columns and "2" the fTAX… columns.
Imports System.IO

Partial Public Class CommonServices : Inherits QuataVik.Core.CommonServicesBase

    ''' <summary>
    ''' Получение оборотов на основном счету ОС по дням и операциям
    ''' из регистров FACALCLIST и FAAMTLIST по InvNumID
    ''' </summary>
    ''' <param name="InvNumID">ID объекта ОС</param>
    ''' <param name="dStartDate">Дата начала периода</param>
    ''' <param name="dEndDate">Дата окончания периода</param>
    ''' <returns>Возвращаются оборот суммы остатка по первоначальной стоимости,
    ''' оборот суммы остатка начисленной амортизации</returns>
    Public Function GetFATurnByOper(ByVal InvNumID As Integer, _
                                    ByVal dStartDate As DateTime, _
                                    ByVal dEndDate As DateTime, _
                                    ByVal Calc As String) As FATurnByOper
        ' The column prefix is assigned only for Calc "1" or "2", and the DEPSUM and BALSUM
        ' ordinals are built from it.
        Dim B_S As String = String.Empty
        Dim fDate As Integer
        Dim fOP As Integer
        Dim fISOPAMT As Integer
        Dim DEP_SUM As Integer
        Dim BAL_SUM As Integer

        ' Accumulates every figure across the reader loop and is returned as it stands, so a
        ' result with no matching rows comes back with all fields at their default.
        Dim Turn As FATurnByOper = New FATurnByOper()

        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand()
        Try
            cmd.Connection = myBOS.Connection()
            ' The CTE stacks cost rows from FACALCLIST, whose depreciation columns and fISOPAMT
            ' are forced to 0, on top of depreciation rows from FAAMTLIST, whose balance columns
            ' are forced to 0. Rows with all six sums at zero are dropped. Sorting by fDATE and
            ' then fORDERNUM keeps operations in date order, which the loop below needs so it can
            ' stop early. The fDEFINC columns are selected but never read here.
            cmd.CommandText = _
            " WITH TURN AS " & vbNewLine & _
            " ( " & vbNewLine & _
            " 	SELECT O.fDATE, O.fOP, O.fORDERNUM " & vbNewLine & _
            "         , fFINBALSUM, fTAXBALSUM, fDEFINCBALSUM " & vbNewLine & _
            "         , cast(0 AS bit) AS fISOPAMT, 0 AS fFINDEPSUM, 0 AS fTAXDEPSUM, 0 AS fDEFINCDEPSUM " & vbNewLine & _
            " 	FROM FACALCLIST AS L " & vbNewLine & _
            "       INNER JOIN FAOPERATIONS AS O " & vbNewLine & _
            "               ON (L.fOPID = O.fOPID) " & vbNewLine & _
            " 	WHERE fINVNUMID = @InvNumID " & vbNewLine & _
            "    UNION ALL " & vbNewLine & _
            " 	SELECT O.fDATE, O.fOP, O.fORDERNUM " & vbNewLine & _
            "         , 0 AS fFINBALSUM, 0 AS fTAXBALSUM, 0 AS fDEFINCBALSUM " & vbNewLine & _
            "         , fISOPAMT, fFINDEPSUM, fTAXDEPSUM, fDEFINCDEPSUM " & vbNewLine & _
            " 	FROM FAAMTLIST AS L " & vbNewLine & _
            "       INNER JOIN FAOPERATIONS AS O " & vbNewLine & _
            "               ON (L.fOPID = O.fOPID) " & vbNewLine & _
            " 	WHERE fINVNUMID = @InvNumID " & vbNewLine & _
            " ) " & vbNewLine & _
            " SELECT * FROM TURN " & vbNewLine & _
            " WHERE fFINBALSUM <> 0 OR fTAXBALSUM <> 0 OR fDEFINCBALSUM <> 0 OR fFINDEPSUM <> 0 OR fTAXDEPSUM <> 0 OR fDEFINCDEPSUM <> 0 " & vbNewLine & _
            " ORDER BY fDATE, fORDERNUM "
            With cmd.Parameters
                .Add("@InvNumID", SqlDbType.Int).Value = InvNumID
            End With

            If Calc = "1" Then B_S = "fFIN"
            If Calc = "2" Then B_S = "fTAX"

            ' The ordinals are resolved once per reader so the loop can fetch values by index.
            Using rdr As SqlClient.SqlDataReader = cmd.ExecuteReader()
                fDate = rdr.GetOrdinal("fDATE")
                fOP = rdr.GetOrdinal("fOP")
                fISOPAMT = rdr.GetOrdinal("fISOPAMT")
                DEP_SUM = rdr.GetOrdinal(B_S & "DEPSUM")
                BAL_SUM = rdr.GetOrdinal(B_S & "BALSUM")

                With Turn
                    While rdr.Read
                        ' Rows dated before the period build the opening balances. The closing
                        ' balances are copied from them on each such row, so a period with no
                        ' movements ends equal to its start. Example: pre-period cost rows of 1000
                        ' and -200 give CostRemS = 800 and CostRemE = 800.
                        If rdr.GetDateTime(fDate) < dStartDate Then
                            .DeprRemS += rdr.GetDecimal(DEP_SUM)
                            .CostRemS += rdr.GetDecimal(BAL_SUM)
                            .DeprRemE = .DeprRemS
                            .CostRemE = .CostRemS
                        ElseIf rdr.GetDateTime(fDate) >= dStartDate AndAlso rdr.GetDateTime(fDate) <= dEndDate Then
                            .DeprRemE += rdr.GetDecimal(DEP_SUM)
                            .CostRemE += rdr.GetDecimal(BAL_SUM)
                            ' fISOPAMT can be true only on FAAMTLIST rows, because FACALCLIST rows
                            ' carry a literal 0. Depreciation charges therefore go to DeprAmt, and
                            ' every other row is classified by its operation code.
                            If rdr.GetBoolean(fISOPAMT) Then
                                .DeprAmt += rdr.GetDecimal(DEP_SUM)
                            Else
                                Select Case rdr.GetString(fOP)
                                    Case "PUR", "PIO"
                                        ' Purchases and puttings into operation share one bucket
                                        ' and record both the cost and the depreciation brought in
                                        ' with the asset.
                                        .CostPUR_PIO += rdr.GetDecimal(BAL_SUM)
                                        .DeprPUR_PIO += rdr.GetDecimal(DEP_SUM)
                                    Case "REC" ' Реконструкция ОС
                                        .CostREC += rdr.GetDecimal(BAL_SUM)
                                    Case "RVL" ' Переоценка ОС
                                        ' Revaluation is split by sign so both buckets stay
                                        ' non-negative. A BAL_SUM of 300 adds 300 to CostRVLDB,
                                        ' while -150 adds 150 to CostRVLCR. Zero falls into the CR
                                        ' branch and adds nothing.
                                        If rdr.GetDecimal(BAL_SUM) > 0 Then
                                            .CostRVLDB += rdr.GetDecimal(BAL_SUM)
                                        Else
                                            .CostRVLCR -= rdr.GetDecimal(BAL_SUM)
                                        End If
                                        ' Depreciation from a revaluation is split the same way as
                                        ' cost: positive amounts go to the DB bucket and negated
                                        ' negatives to the CR bucket.
                                        If rdr.GetDecimal(DEP_SUM) > 0 Then
                                            .DeprRVLDB += rdr.GetDecimal(DEP_SUM)
                                        Else
                                            .DeprRVLCR -= rdr.GetDecimal(DEP_SUM)
                                        End If
                                    Case "PRT" ' Частичная ликвидация ОС
                                        ' Partial liquidation and write-off amounts are
                                        ' subtracted. A decrease stored as a negative number, such
                                        ' as -400, therefore appears in the bucket as a positive
                                        ' 400.
                                        .CostPRT -= rdr.GetDecimal(BAL_SUM)
                                        .DeprPRT -= rdr.GetDecimal(DEP_SUM)
                                    Case "OFF" ' Списание ОС
                                        .CostOFF -= rdr.GetDecimal(BAL_SUM)
                                        .DeprOFF -= rdr.GetDecimal(DEP_SUM)
                                End Select
                            End If
                        Else
                            ' Because of the ORDER BY fDATE, the first row dated after dEndDate
                            ' means all later rows are too, so reading stops there.
                            Exit While
                        End If
                    End While
                End With
            End Using
        Finally
            ' The command is disposed in Finally, and the reader is released by its own Using
            ' block even if reading throws.
            cmd.Dispose()
        End Try

        Return Turn
    End Function

    ''' <summary>
    ''' Получение оборотов на основном счету ОС по дням и операциям
    ''' из регистров FACALCLIST и FAAMTLIST по группе ОС
    ''' </summary>
    ''' <param name="dStartDate">Дата начала периода</param>
    ''' <param name="dEndDate">Дата окончания периода</param>
    ''' <returns>Возвращаются оборот суммы остатка начисленной амортизации
    ''' </returns>
    Public Function GetFAGroupTurnByOper(ByVal FAGroup As String, _
                                         ByVal dStartDate As DateTime, _
                                         ByVal dEndDate As DateTime, _
                                         ByVal Calc As String) As FATurnByOper
        Dim B_S As String
        Dim fDate As Integer ' Индекс поля fDATE
        Dim fOP As Integer ' Индекс поля fOP
        Dim BAL_SUM As Integer ' Индекс поля fBALSUM 
        ' The depreciation-reform cut-off date is read once and compared against each PUR and PIO
        ' row below.
        Dim NewDepCalcDate As DateTime = myBOS.Params.FANewDepCalcDate.Value

        Dim Turn As FATurnByOper = New FATurnByOper()
        With Turn
            Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand()
            Try
                cmd.Connection = myBOS.Connection()
                ' Sums FACALCLIST balance amounts per date and operation over every asset whose
                ' type maps to the group through FATYPES.fFAGROUP. The zero filter is in WHERE, so
                ' it removes individual register rows before grouping, not zero totals. No date
                ' range is applied in SQL, so the whole history is read and filtered in the loop.
                cmd.CommandText = _
                " WITH TURN AS " & vbNewLine & _
                " ( " & vbNewLine & _
                " 	SELECT O.fDATE, O.fOP, L.fINVNUMID AS INVNUMID " & vbNewLine & _
                "         , fFINBALSUM, fTAXBALSUM " & vbNewLine & _
                " 	FROM FACALCLIST AS L " & vbNewLine & _
                "       INNER JOIN FAOPERATIONS AS O " & vbNewLine & _
                "               ON (L.fOPID = O.fOPID)) " & vbNewLine & _
                " SELECT TURN.fDATE, TURN.fOP, SUM(fFINBALSUM) AS fFINBALSUM, SUM(fTAXBALSUM) as fTAXBALSUM  FROM TURN INNER JOIN FAINVNUM AS FA ON  TURN.INVNUMID = FA.fINVNUMID " & vbNewLine & _
                " JOIN FATYPES AS T ON FA.fTYPE = T.fCODE " & _
                " WHERE (fFINBALSUM <> 0 OR fTAXBALSUM <> 0) " & vbNewLine & _
                " AND T.fFAGROUP = @FAGroup " & _
                " GROUP BY fFAGROUP, fDATE, fOP " & _
                " ORDER BY fDATE "

                With cmd.Parameters
                    .Add("@FAGroup", SqlDbType.NChar, 2).Value = FAGroup
                End With

                ' Unlike the per-asset method, any Calc value other than "1" selects the tax
                ' columns here.
                B_S = If(Calc = "1", "fFIN", "fTAX")

                Using rdr As SqlClient.SqlDataReader = cmd.ExecuteReader()
                    fDate = rdr.GetOrdinal("fDATE")
                    fOP = rdr.GetOrdinal("fOP")
                    BAL_SUM = rdr.GetOrdinal(B_S & "BALSUM")

                    While rdr.Read()
                        ' Rows outside the period are skipped without leaving the loop, and no
                        ' opening or closing balances are built. Only the Cost… fields of Turn are
                        ' filled, so every Depr… field stays at its default.
                        If rdr.GetDateTime(fDate) >= dStartDate AndAlso rdr.GetDateTime(fDate) <= dEndDate Then
                            Select Case rdr.GetString(fOP)
                                Case "PUR", "PIO"
                                    If rdr.GetDateTime(fDate) >= NewDepCalcDate Then 'В реформе амортизации не участвуют первоначальные документы
                                        .CostPUR_PIO += rdr.GetDecimal(BAL_SUM)
                                    End If
                                Case "REC" ' Реконструкция ОС
                                    .CostREC += rdr.GetDecimal(BAL_SUM)
                                Case "RVL" ' Переоценка ОС
                                    ' Same sign split as the per-asset method, applied to the
                                    ' grouped sums: positive totals add to CostRVLDB and negated
                                    ' negatives to CostRVLCR.
                                    If rdr.GetDecimal(BAL_SUM) > 0 Then
                                        .CostRVLDB += rdr.GetDecimal(BAL_SUM)
                                    Else
                                        .CostRVLCR -= rdr.GetDecimal(BAL_SUM)
                                    End If
                                Case "PRT" ' Частичная ликвидация ОС
                                    ' Decreases are subtracted so that negative grouped amounts
                                    ' show as positive PRT and OFF totals.
                                    .CostPRT -= rdr.GetDecimal(BAL_SUM)
                                Case "OFF" ' Списание ОС
                                    .CostOFF -= rdr.GetDecimal(BAL_SUM)
                            End Select
                        End If
                    End While
                End Using
            Finally
                cmd.Dispose()
            End Try
        End With

        Return Turn
    End Function

    ''' <summary>
    ''' Получение начальной остаточной стоимости групп ОС по году согласно записей из таблицы FAINITVALUES
    ''' </summary>
    ''' <param name="FAGroup">Группа ОС</param>
    ''' <param name="Year">Год по которому нужно получить начальную остаточную стоимость групп ОС согласно записей из таблицы FAINITVALUES</param>
    ''' <returns>Возвращается значение начальной остаточной стоимости групп ОС</returns>
    Public Function GetFAGroupInitValueByYear(ByVal FAGroup As String, ByVal Year As Short) As Decimal
        Using cmd As New SqlClient.SqlCommand()
            cmd.Connection = myBOS.Connection()
            ' fCODE holds the group code and fYEAR the year, so one row per group and year is
            ' expected.
            cmd.CommandText = " SELECT fSUMM FROM FAINITVALUES WHERE fCODE = @FAGroup AND fYEAR = @Year "
            With cmd.Parameters
                .Add("@FAGroup", SqlDbType.NChar, 2).Value = FAGroup
                .Add("@Year", SqlDbType.SmallInt).Value = Year
            End With
            Using rdr As SqlClient.SqlDataReader = cmd.ExecuteReader()
                Dim indFSUMM As Integer
                ' Only the first row is read. When the group has no row for the year, the method
                ' returns 0, so a missing row and a stored zero look the same to the caller.
                If rdr.Read() Then
                    indFSUMM = rdr.GetOrdinal("fSUMM")
                    Return rdr.GetDecimal(indFSUMM)
                Else
                    Return 0
                End If
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Проверяет, если существуют начальные остаточные стоимости по всем группам ОС согласно записей в таблице FAINITVALUES, то выражение истенно
    ''' </summary>
    Public Function ExistFAGroupInitValueByYear(ByVal Year As Short) As Boolean
        ' Starts as True, so with no groups in FAGROUPS at all the method reports True.
        Dim res As Boolean = True
        Using cmd As New SqlClient.SqlCommand()
            cmd.Connection = myBOS.Connection()
            ' The LEFT JOIN returns one row per group. I.fCODE is NULL exactly when that group has
            ' no FAINITVALUES row for the year.
            cmd.CommandText = " SELECT I.fCODE AS CODE " & _
                                " FROM FAGROUPS AS G left JOIN FAINITVALUES AS I ON I.fCODE = G.fCODE                  AND I.fYEAR = @Year "
            With cmd.Parameters
                .Add("@Year", SqlDbType.SmallInt).Value = Year
            End With
            Using rdr As SqlClient.SqlDataReader = cmd.ExecuteReader()
                While rdr.Read()
                    ' The first group found without a value for the year is enough to answer
                    ' False, so reading stops there.
                    If IsDBNull(rdr(rdr.GetOrdinal("CODE"))) Then
                        res = False
                        Exit While
                    End If
                End While
            End Using
        End Using
        Return res
    End Function

    ''' <summary>
    ''' Проверяет, если за указанный год нет начальных остаточных стоимостей, не равных 0, то выражение истинно
    ''' </summary>
    Public Function ExistFAGroupInitValueForFirstYear(ByVal Year As Short) As Boolean
        ' True is kept when the year has no non-zero row. That includes a year with no rows at all
        ' and a year whose rows are all zero.
        Dim res As Boolean = True
        Using cmd As New SqlClient.SqlCommand()
            cmd.Connection = myBOS.Connection()
            cmd.CommandText = " SELECT fCODE " & _
                                " FROM FAINITVALUES " & _
                                " WHERE fYEAR = @Year AND fSUMM <> 0"
            With cmd.Parameters
                .Add("@Year", SqlDbType.SmallInt).Value = Year
            End With
            Using rdr As SqlClient.SqlDataReader = cmd.ExecuteReader()
                ' One non-zero row for the year is enough to return False.
                If rdr.Read() Then
                    res = False
                End If
            End Using
        End Using
        Return res
    End Function

    ''' <summary>
    ''' Изменяет/добавляет в таблицу FAINITVALUES записи с остатками по группе ОС согласно значениям с последнего преобразования
    ''' </summary>
    Public Sub FillFAGroupsInitValues(ByVal FAGroupInitValues As Dictionary(Of String, Decimal), ByVal Year As Integer)
        ' First step: collect every group code so that each one can be given a row for the next
        ' year.
        Dim FAGroups As List(Of String) = New List(Of String)
        Using cmd As New SqlClient.SqlCommand()
            cmd.Connection = myBOS.Connection()
            cmd.CommandText = " SELECT fCODE FROM FAGROUPS "
            Using rdr As SqlClient.SqlDataReader = cmd.ExecuteReader()
                Dim ind As Integer
                While rdr.Read()
                    ind = rdr.GetOrdinal("fCODE")
                    FAGroups.Add(rdr(ind))
                End While
            End Using
        End Using
        Using cmdAdd As New SqlClient.SqlCommand()
            With cmdAdd
                .Connection = myBOS.Connection()
                ' Second step: inserts a zero row for Year + 1 only where the group has none, so
                ' rows that already exist keep their sums. This guarantees the UPDATE below finds
                ' a row for each FAGROUPS code.
                .CommandText = "IF NOT EXISTS( SELECT * FROM FAINITVALUES WHERE fCODE = @CODE AND fYEAR = @YEAR )" & _
                               "       BEGIN " & _
                               "        INSERT INTO FAINITVALUES(fCODE, fYEAR, fSUMM)" & _
                               "                           VALUES(@CODE, @YEAR, @SUMM)" & _
                               "       END "
                With .Parameters
                    ' The parameters are created once and reused, with only @CODE changed for each
                    ' group.
                    .Add("@CODE", SqlDbType.NChar, 2)
                    ' Values are always written for the year after Year. For example, Year = 2020
                    ' fills the rows for 2021.
                    .Add("@YEAR", SqlDbType.SmallInt).Value = Year + 1
                    .Add("@SUMM", SqlDbType.Money).Value = 0
                End With
                For Each Group As String In FAGroups
                    .Parameters("@CODE").Value = Group
                    .ExecuteNonQuery()
                Next
            End With
        End Using
        Using cmdUpd As New SqlClient.SqlCommand()
            With cmdUpd
                .Connection = myBOS.Connection()
                ' Third step: overwrites the sums with the dictionary values. A key that matches
                ' no existing row updates nothing. Groups missing from the dictionary keep their
                ' existing sum or the 0 just inserted.
                .CommandText = " UPDATE FAINITVALUES SET fSUMM = @SUMM " & _
                                " WHERE fCODE = @CODE AND fYEAR = @YEAR "
                With .Parameters
                    .Add("@CODE", SqlDbType.NChar, 2)
                    .Add("@YEAR", SqlDbType.SmallInt).Value = Year + 1
                    .Add("@SUMM", SqlDbType.Money)
                End With
                For Each item As KeyValuePair(Of String, Decimal) In FAGroupInitValues
                    .Parameters("@CODE").Value = item.Key
                    .Parameters("@SUMM").Value = item.Value
                    .ExecuteNonQuery()
                Next
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Получение количеств ОС, для определения начальных остаточных стоимостей ОС
    ''' </summary>
    Public Function GetFAGroupInitQtyByYear(StartDate As DateTime) As Dictionary(Of String, Integer)
        Dim InitFAGroupsQty As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand()
        Try
            cmd.Connection = myBOS.Connection()
            ' Counts FACALCLIST rows of PUR operations per F.fGROUP. The window starts on the
            ' reform date inclusive and ends before StartDate. COUNT is not DISTINCT, so an asset
            ' with several PUR rows in the window is counted once per row.
            cmd.CommandText = " SELECT F.fGROUP As FAGROUP, count(L.fINVNUMID) AS Qty " & _
                " FROM FAOPERATIONS AS O JOIN FACALCLIST AS L ON L.fOPID = O.fOPID " & _
                " JOIN FAINVNUM AS F ON F.fINVNUMID = L.fINVNUMID " & _
                "  WHERE O.fDATE >= @NewDepCalcDate AND O.fDATE < @StartDate " & _
                " AND O.fOP = 'PUR' " & _
                " GROUP BY F.fGROUP "
            With cmd.Parameters
                .Add("@NewDepCalcDate", SqlDbType.SmallDateTime).Value = myBOS.Params.FANewDepCalcDate
                .Add("@StartDate", SqlDbType.SmallDateTime).Value = StartDate
            End With
            Using rdr As SqlClient.SqlDataReader = cmd.ExecuteReader()
                Dim indFAGROUP As Integer
                Dim indQTY As Integer
                With rdr
                    ' The first Read is done separately so the ordinals are fetched once. The
                    ' While loop then adds the remaining rows. GROUP BY makes each group appear
                    ' only once, so Dictionary.Add meets no duplicate key. An empty result returns
                    ' an empty dictionary.
                    If .Read() Then
                        indFAGROUP = .GetOrdinal("FAGROUP")
                        indQTY = .GetOrdinal("Qty")
                        InitFAGroupsQty.Add(.GetString(indFAGROUP), .GetInt32(indQTY))
                        While .Read()
                            InitFAGroupsQty.Add(.GetString(indFAGROUP), .GetInt32(indQTY))
                        End While
                    End If
                End With
            End Using
        Finally
            cmd.Dispose()
        End Try
        Return InitFAGroupsQty
    End Function

    ''' <summary>
    ''' Returns the synthetic accounts from the asset's latest FAMOVELIST row whose fOPID is below
    ''' OpID, or Nothing when there is no earlier row.
    ''' </summary>
    Public Function GetPreviousSyntAccountsByOpID(ByVal InvNumID As Integer, ByVal OpID As Long) As FAMOV_Movement.FAMoveSpecificationRow
        Dim Specifi As FAMOV_Movement.FAMoveSpecificationRow = Nothing
        Using cmd As New SqlClient.SqlCommand()
            cmd.Connection = myBOS.Connection()
            ' TOP(1) combined with ORDER BY fOPID DESC picks the row with the largest fOPID still
            ' below OpID.
            cmd.CommandText = " SELECT TOP(1) " & _
                "  fBALACC, fDEPACC, fEXPACC "
            With cmd
                .CommandText += " FROM FAMOVELIST " & _
                    " WHERE fINVNUMID = @InvNumID And fOPID < @OpID " & _
                    " ORDER BY fOPID DESC "
                With .Parameters
                    .Add("@InvNumID", SqlDbType.Int).Value = InvNumID
                    .Add("@OpID", SqlDbType.BigInt).Value = OpID
                End With
                Using dr As SqlClient.SqlDataReader = .ExecuteReader
                    If dr.Read Then
                        ' The row is created only when a record exists, which is how callers can
                        ' tell that there was no previous movement.
                        Specifi = New FAMOV_Movement.FAMoveSpecificationRow
                        Specifi.InvNumID = InvNumID
                        Specifi.BalSyntAccount = dr.GetString(dr.GetOrdinal("fBALACC"))
                        Specifi.DepSyntAccount = dr.GetString(dr.GetOrdinal("fDEPACC"))
                        Specifi.ExpSyntAccount = dr.GetString(dr.GetOrdinal("fEXPACC"))
                    End If
                End Using
            End With
        End Using
        Return Specifi
    End Function

    ''' <summary>
    ''' Возвращает количество документов приходов и переоценок ОС для которых значения
    ''' поля fIsDataChanged в обеих операциях и проведках не равно 1
    ''' </summary>
    Public Function GetProblematicFADocsCount() As Integer
        Dim res As Integer
        Using cmd As New SqlClient.SqlCommand()
            cmd.Connection = myBOS.Connection()
            ' The timeout is in seconds, so this count over the whole register may run for up to
            ' an hour.
            cmd.CommandTimeout = 3600
            ' The operation-code filter is built by CreateListCondition from a space-separated
            ' code list. A row is counted unless both its fFINISDATACHANGED and fTAXISDATACHANGED
            ' flags equal 1.
            cmd.CommandText = "SELECT IsNull(COUNT(*), 0) AS DocCount FROM FACALCLIST AS L INNER JOIN FAOPERATIONS AS O" & _
                              "         ON (L.fOPID = O.fOPID) WHERE " & QuataVik.Core.StringExtension.CreateListCondition("+ RVL REC PRT STR", "O.fOP", " ", False) & _
                              " And Not (L.fFINISDATACHANGED = 1 And L.fTAXISDATACHANGED = 1) "
            res = cmd.ExecuteScalar
        End Using
        Return res
    End Function

#Region "____ Загрузка изображений ____"

    ''' <summary>
    ''' Returns the fIMAGE bytes of a material, or an empty array when the row is missing or the
    ''' image is NULL.
    ''' </summary>
    Public Function LoadMTImage(ByVal MTID As Integer) As Byte()
        Dim res As New MemoryStream

        Using cmd As New SqlClient.SqlCommand()
            cmd.Connection = myBOS.Connection()
            cmd.CommandTimeout = myBOS.ReportQueryTimeout
            ' The length is selected in front of the blob so the buffer can be sized before the
            ' bytes are read.
            cmd.CommandText = " SELECT cast(DATALENGTH(fIMAGE) AS int) , fIMAGE" & _
                " FROM MATERIALS" & _
                " WHERE fMTID = @MTID "

            With cmd.Parameters
                .Add("@MTID", SqlDbType.Int).Value = MTID
            End With

            ' SequentialAccess streams the columns and requires them to be read in order, so
            ' column 0, the length, is read before column 1, the blob.
            Using rdr As SqlClient.SqlDataReader = cmd.ExecuteReader(CommandBehavior.SequentialAccess)
                If rdr.Read AndAlso Not rdr.IsDBNull(0) Then
                    Dim dataLength As Int32
                    dataLength = rdr.GetInt32(0)
                    ' The array runs from 0 to dataLength - 1. A length of 0 gives an empty array
                    ' and writes nothing.
                    Dim b(0 To dataLength - 1) As Byte
                    rdr.GetBytes(1, 0, b, 0, dataLength)
                    res.Write(b, 0, dataLength)
                End If
            End Using
            res.Flush()
        End Using
        Return res.ToArray
    End Function

    ''' <summary>
    ''' Works like LoadMTImage but reads fIMAGE from EMPLOYEES by fEMPLID. It returns an empty array
    ''' when there is no row or the image is NULL.
    ''' </summary>
    Public Function LoadEmployeeImage(ByVal EmployeeID As Integer) As Byte()
        Dim res As New MemoryStream
        Using cmd As New SqlClient.SqlCommand()
            cmd.Connection = myBOS.Connection()
            cmd.CommandTimeout = myBOS.ReportQueryTimeout
            cmd.CommandText = " SELECT cast(DATALENGTH(fIMAGE) AS int) , fIMAGE" & _
                " FROM EMPLOYEES" & _
                " WHERE fEMPLID = @EMPLID "

            With cmd.Parameters
                .Add("@EMPLID", SqlDbType.Int).Value = EmployeeID
            End With

            ' The same column order is needed here as in LoadMTImage: the length is read before
            ' the blob under SequentialAccess.
            Using rdr As SqlClient.SqlDataReader = cmd.ExecuteReader(CommandBehavior.SequentialAccess)
                If rdr.Read AndAlso Not rdr.IsDBNull(0) Then
                    Dim dataLength As Int32
                    dataLength = rdr.GetInt32(0)
                    Dim b(0 To dataLength - 1) As Byte
                    rdr.GetBytes(1, 0, b, 0, dataLength)
                    res.Write(b, 0, dataLength)
                End If
            End Using
            res.Flush()
        End Using
        Return res.ToArray
    End Function

    ''' <summary>
    ''' Returns the raw bytes of the account's fDESCR column from CHARTOFACC. Any decoding of these
    ''' bytes is left to the caller.
    ''' </summary>
    Public Function LoadSyntAccDescr(ByVal SyntAcc As String) As Byte()
        Dim res As New MemoryStream
        Using cmd As New SqlClient.SqlCommand()
            cmd.Connection = myBOS.Connection()
            cmd.CommandTimeout = myBOS.ReportQueryTimeout
            cmd.CommandText = " SELECT cast(DATALENGTH(fDESCR) AS int) , fDESCR" & _
                " FROM CHARTOFACC" & _
                " WHERE fACC = @Acc "

            With cmd.Parameters
                ' The account parameter is declared as NVarChar(12), so a longer account string
                ' will not fit this parameter.
                .Add("@Acc", SqlDbType.NVarChar, 12).Value = SyntAcc
            End With

            Using rdr As SqlClient.SqlDataReader = cmd.ExecuteReader(CommandBehavior.SequentialAccess)
                ' A missing account or a NULL description leaves the stream empty, so the method
                ' returns a zero-length array.
                If rdr.Read AndAlso Not rdr.IsDBNull(0) Then
                    Dim dataLength As Int32
                    dataLength = rdr.GetInt32(0)

                    Dim b(0 To dataLength - 1) As Byte
                    rdr.GetBytes(1, 0, b, 0, dataLength)
                    res.Write(b, 0, dataLength)
                End If
            End Using
            res.Flush()
        End Using
        Return res.ToArray
    End Function
#End Region

    ''' <summary>
    ''' No return type is declared, so the method returns Object. Each new document object is built
    ''' on myBOS and handed to GetDocumentPrintWrapper.
    ''' </summary>
    Public Function GetDocumentPrintWrapperByType(ByVal DocType As DocumentType)
        Select Case DocType
            Case DocumentType.CashInDoc
                Return GetDocumentPrintWrapper(New CashIn(myBOS))
            Case DocumentType.CashOutDoc
                Return GetDocumentPrintWrapper(New CashOut(myBOS))
            Case DocumentType.MemOrderDoc
                Return GetDocumentPrintWrapper(New MemOrder(myBOS))
            Case DocumentType.PayOrdDoc
                Return GetDocumentPrintWrapper(New PayOrd(myBOS))
            Case DocumentType.MTComplectationDoc
                Return GetDocumentPrintWrapper(New MTComplectation(myBOS))
            Case DocumentType.MTDeComplectationDoc
                Return GetDocumentPrintWrapper(New MTDecomplectation(myBOS))
            Case DocumentType.MTExpenseDoc
                Return GetDocumentPrintWrapper(New MTExpense(myBOS))
            Case DocumentType.MTStockTakingDoc
                Return GetDocumentPrintWrapper(New MTStockTaking(myBOS))
            Case DocumentType.InvoiceForPayDoc
                Return GetDocumentPrintWrapper(New InvoiceForPay(myBOS))
            Case DocumentType.ReconciliationDoc
                Return GetDocumentPrintWrapper(New Reconciliation(myBOS))
            Case DocumentType.MTIncomeDoc
                Return GetDocumentPrintWrapper(New MTIncomeGE(myBOS))
            Case DocumentType.MTMoveDoc
                Return GetDocumentPrintWrapper(New MTMoveGE(myBOS))
            Case DocumentType.MTInvoiceDoc
                Return GetDocumentPrintWrapper(New MTInvoiceGE(myBOS))
            Case DocumentType.MTInvoiceRetailDoc
                Return GetDocumentPrintWrapper(New MTInvoiceRetailGE(myBOS))
            Case DocumentType.MTInvoiceUnitGEDoc
                Return GetDocumentPrintWrapper(New MTInvoiceUnitGE(myBOS))
            Case DocumentType.MTReturnToSupplierDoc
                Return GetDocumentPrintWrapper(New MTReturnToSupplierGE(myBOS))
            Case DocumentType.QWIncomeDoc
                Return GetDocumentPrintWrapper(New QWIncome(myBOS))
            Case DocumentType.QWExploitDoc
                Return GetDocumentPrintWrapper(New QWExploit(myBOS))
            Case DocumentType.QWMoveDoc
                Return GetDocumentPrintWrapper(New QWMove(myBOS))
            Case DocumentType.QWOffDoc
                Return GetDocumentPrintWrapper(New QWOff(myBOS))
            Case DocumentType.MTOverheadExpDoc
                Return GetDocumentPrintWrapper(New MTOverheadExp(myBOS))
            Case DocumentType.MTRevaluationDoc
                Return GetDocumentPrintWrapper(New MTRevaluation(myBOS))
            Case DocumentType.ReceivedServiceDoc
                Return GetDocumentPrintWrapper(New ReceivedService(myBOS))
            Case DocumentType.SyntAccRevaluationDoc
                Return GetDocumentPrintWrapper(New SyntAccRevaluation(myBOS))
            Case DocumentType.PartnerRevaluationDoc
                Return GetDocumentPrintWrapper(New PartnerRevaluation(myBOS))
            Case DocumentType.SyntAccPartGroupRevaluationDoc
                Return GetDocumentPrintWrapper(New SyntAccPartGroupRevaluation(myBOS))
            Case DocumentType.CurrencyConversionDoc
                Return GetDocumentPrintWrapper(New CurrencyConversion(myBOS))
            Case DocumentType.FAStockTakingDoc
                Return GetDocumentPrintWrapper(New FAStockTaking(myBOS))
            ' Some document types share one document class: PUR and PPP use FAPPP_PurchasePutting,
            ' five movement types use FAMOV_Movement, and REC and PRT use FAREC_Reconstruction.
            Case DocumentType.FAPUR_PurchaseDoc, DocumentType.FAPPP_PurchasePuttingDoc
                Return GetDocumentPrintWrapper(New FAPPP_PurchasePutting(myBOS))
            Case DocumentType.FAPIO_PuttingIntoOperationDoc, DocumentType.FAMOV_MovementDoc, DocumentType.FATMP_TemporaryDemountingDoc, DocumentType.FARIO_ReturnInOperationDoc, DocumentType.FAOFF_WriteOffDoc
                Return GetDocumentPrintWrapper(New FAMOV_Movement(myBOS))
            Case DocumentType.FAREC_ReconstructionDoc, DocumentType.FAPRT_PartialLiquidationDoc
                Return GetDocumentPrintWrapper(New FAREC_Reconstruction(myBOS))
            Case DocumentType.WG_SocBenefitCalcDoc
                Return GetDocumentPrintWrapper(New WG_SocBenefitCalc(myBOS))
            Case DocumentType.WG_PaymentDoc
                Return GetDocumentPrintWrapper(New WG_Payments(myBOS))
            ' Any document type not listed above returns Nothing, so callers must handle a missing
            ' wrapper.
            Case Else
                Return Nothing
        End Select
    End Function
End Class
