' Partner remainders, material lookups and price-list checks for the accountant business layer,
' run as SQL against the connection that myBOS supplies. Each method builds its own SqlCommand,
' binds typed parameters, and disposes the command and reader before it returns. None of them
' opens or closes the connection, so it must already be open when they are called. The remainder
' methods add per-currency totals into ByRef decimals and return whether any row came back. The
' existence checks read a 1 or 0 scalar, and the mapping and price methods fill result objects
' from the first row or from every row.
Imports QuataVik.Core

Partial Public Class CommonServices
    Inherits CommonServicesBase

#Region "Get Some Entry Dates by Partner"
    Private Function GetLastOrFirstEntriesDateByPartner(ByVal SyntheticAcc As String _
                                                      , ByVal intPartID As Integer _
                                                      , ByVal CurrCode As String _
                                                      , ByVal BaseISN As Guid _
                                                      , ByVal OpCode As String _
                                                      , ByVal LastEntries As Boolean) As Date
        ' Returns First or Last Entrie date by Partner of the given selected row count
        Dim dLastOrFirstEntriesDate As Date

        Using myIDBCmd As New SqlClient.SqlCommand()
            With myIDBCmd

                .Connection = myBOS.Connection()

                ' TOP(1) together with the ORDER BY added at the end makes the query return one
                ' date only: the first or last one by date.
                .CommandText = _
                " SELECT TOP(1) fDATE " & _
                " FROM ENTRIES " & _
                " WHERE fACC = @Acc AND fPARTID = @PartID "           ' String

                .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = SyntheticAcc
                .Parameters.Add("@PartID", SqlDbType.Int).Value = intPartID

                ' Blank or whitespace-only codes mean "any operation" and "any currency", so
                ' neither the clause nor its parameter is added.
                If Not String.IsNullOrWhiteSpace(OpCode) Then
                    .CommandText &= " AND fOP = @Op "                 ' Char
                    .Parameters.Add("@Op", SqlDbType.Char, 1).Value = OpCode
                End If

                If Not String.IsNullOrWhiteSpace(CurrCode) Then
                    .CommandText &= " AND fCUR = @CurrCode "           ' NChar
                    .Parameters.Add("@CurrCode", SqlDbType.NChar, 3).Value = CurrCode
                End If

                ' A non-empty BaseISN drops the entries tied to that base from the search.
                ' Guid.Empty turns this exclusion off.
                If BaseISN <> Guid.Empty Then
                    .CommandText &= " AND NOT fBASE = @BaseISN "
                    .Parameters.Add("@BaseISN", SqlDbType.UniqueIdentifier).Value = BaseISN
                End If

                ' The ORDER BY has to be appended after every optional WHERE condition, or the SQL
                ' would be malformed. DESC picks the last entry and ASC picks the first.
                .CommandText &= _
                " ORDER BY fDATE " & If(LastEntries, " DESC ", " ASC ")

                Using drEntries As SqlClient.SqlDataReader = .ExecuteReader
                    With drEntries
                        If .Read Then
                            dLastOrFirstEntriesDate = .GetDateTime(.GetOrdinal("fDATE"))
                        Else
                            ' When no entry matches, the result is CommonConstants.minOPDate
                            ' instead of an exception, so callers must treat that value as "no
                            ' entries".
                            dLastOrFirstEntriesDate = CommonConstants.minOPDate
                        End If
                    End With
                End Using ' drEntries
            End With
        End Using ' myIDBCmd

        Return dLastOrFirstEntriesDate
    End Function

#End Region

#Region "Existence of remainders"
    ''' <summary>
    ''' Calls asp_getRemByPartner and reads its rows, one per currency, through the fCUR, CURREM and
    ''' REM columns. The result is HasRows, which is taken before the currency filter. It can
    ''' therefore be True while neither total changes because no row had the requested currency. The
    ''' ByRef totals are added to, never reset, so the caller must pass zeros to get a fresh sum.
    ''' </summary>
    Private Function ExistRemByPartner(ByVal SyntheticAcc As String _
                                     , ByVal intPartID As Integer _
                                     , ByVal CurrCode As String _
                                     , ByRef dRemCurr As Decimal _
                                     , ByRef dRemNCC As Decimal) As Boolean

        ' Returns remainders of the given synthetic account by Synthetic + Partner analytic
        ExistRemByPartner = False

        Using mySQLCmd As New SqlClient.SqlCommand()
            With mySQLCmd
                .Connection = myBOS.Connection
                ' The report timeout is used here because the stored procedure aggregates
                ' remainders and may run longer than a plain lookup.
                .CommandTimeout = myBOS.ReportQueryTimeout
                .CommandType = CommandType.StoredProcedure
                .CommandText = "asp_getRemByPartner"
                .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = SyntheticAcc
                .Parameters.Add("@PartID", SqlDbType.Int).Value = intPartID

                Using dr As SqlClient.SqlDataReader = .ExecuteReader
                    With dr
                        Dim colCur As Integer = .GetOrdinal("fCUR")
                        Dim colRemCurr As Integer = .GetOrdinal("CURREM")
                        Dim colRem As Integer = .GetOrdinal("REM")

                        ' This is set from HasRows before any Read, so an empty result returns
                        ' False and leaves both totals untouched.
                        ExistRemByPartner = .HasRows

                        While .Read()
                            ' The currency is compared after trimming fCUR. Example: rows (USD,
                            ' CURREM 10, REM 4000) and (EUR, CURREM 5, REM 2100) with CurrCode
                            ' "USD" add 10 to dRemCurr and 4000 to dRemNCC. With a blank CurrCode,
                            ' they add 15 and 6100.
                            If (String.IsNullOrWhiteSpace(CurrCode) OrElse _
                                .GetString(colCur).Trim() = CurrCode) Then
                                dRemCurr += .GetDecimal(colRemCurr)
                                dRemNCC += .GetDecimal(colRem)
                            End If
                        End While
                    End With ' dr
                End Using ' dr

            End With ' mySQLCmd
        End Using ' mySQLCmd
    End Function

    ''' <summary>
    ''' Works the same way as ExistRemByPartner, but calls asp_getRemByAnalytic1, keyed on the
    ''' account and the first analytic code. It has the same rules: HasRows decides the result, the
    ''' totals accumulate into the caller's variables, and a blank CurrCode means all currencies.
    ''' </summary>
    Private Function ExistRemByAnalytic1(ByVal SyntheticAcc As String _
                                       , ByVal Analaytic1 As String _
                                       , ByVal CurrCode As String _
                                       , ByRef dRemCurr As Decimal _
                                       , ByRef dRemNCC As Decimal) As Boolean

        ' Returns remainders of the given synthetic account by Synthetic + Analytic1
        ExistRemByAnalytic1 = False

        Using mySQLCmd As New SqlClient.SqlCommand()
            With mySQLCmd
                .Connection = myBOS.Connection
                .CommandTimeout = myBOS.ReportQueryTimeout
                .CommandType = CommandType.StoredProcedure
                .CommandText = "asp_getRemByAnalytic1"
                .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = SyntheticAcc
                .Parameters.Add("@Analytic1", SqlDbType.NVarChar, 12).Value = Analaytic1

                Using dr As SqlClient.SqlDataReader = .ExecuteReader
                    With dr
                        Dim colCur As Integer = .GetOrdinal("fCUR")
                        Dim colRemCurr As Integer = .GetOrdinal("CURREM")
                        Dim colRem As Integer = .GetOrdinal("REM")

                        ExistRemByAnalytic1 = .HasRows

                        While .Read()
                            If (String.IsNullOrWhiteSpace(CurrCode) OrElse _
                                .GetString(colCur).Trim() = CurrCode) Then
                                dRemCurr += .GetDecimal(colRemCurr)
                                dRemNCC += .GetDecimal(colRem)
                            End If
                        End While
                    End With ' dr
                End Using ' dr
            End With ' mySQLCmd
        End Using ' mySQLCmd
    End Function

    ''' <summary>
    ''' Works the same way as ExistRemByAnalytic1, but calls asp_getRemByAnalytic2, which takes the
    ''' second analytic code. The filtering and the accumulation into dRemCurr and dRemNCC are
    ''' identical.
    ''' </summary>
    Private Function ExistRemByAnalytic2(ByVal SyntheticAcc As String _
                                       , ByVal Analaytic2 As String _
                                       , ByVal CurrCode As String _
                                       , ByRef dRemCurr As Decimal _
                                       , ByRef dRemNCC As Decimal) As Boolean

        ' Returns remainders of the given synthetic account by Synthetic + Analytic2
        ExistRemByAnalytic2 = False

        Using mySQLCmd As New SqlClient.SqlCommand()
            With mySQLCmd
                .Connection = myBOS.Connection
                .CommandTimeout = myBOS.ReportQueryTimeout
                .CommandType = CommandType.StoredProcedure
                .CommandText = "asp_getRemByAnalytic2"
                .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = SyntheticAcc
                .Parameters.Add("@Analytic2", SqlDbType.NVarChar, 12).Value = Analaytic2

                Using dr As SqlClient.SqlDataReader = .ExecuteReader
                    With dr
                        Dim colCur As Integer = .GetOrdinal("fCUR")
                        Dim colRemCurr As Integer = .GetOrdinal("CURREM")
                        Dim colRem As Integer = .GetOrdinal("REM")

                        ExistRemByAnalytic2 = .HasRows

                        While .Read()
                            If (String.IsNullOrWhiteSpace(CurrCode) OrElse _
                                .GetString(colCur).Trim() = CurrCode) Then
                                dRemCurr += .GetDecimal(colRemCurr)
                                dRemNCC += .GetDecimal(colRem)
                            End If
                        End While
                    End With ' dr
                End Using ' dr
            End With ' mySQLCmd
        End Using ' mySQLCmd
    End Function

    ''' <summary>
    ''' Sums ACCREST remainders per currency with ad-hoc SQL instead of a stored procedure. The
    ''' WHERE clause holds only the criteria that were supplied, so any mix of partner, first
    ''' analytic and second analytic can be queried. The result and the ByRef totals follow the same
    ''' rules as the other ExistRem methods: True if any currency row came back, and totals added to
    ''' rather than replaced.
    ''' </summary>
    Private Function ExistRemByAnalytics(ByVal SyntheticAcc As String _
                                       , ByVal intPartID As Integer _
                                       , ByVal Analytic1 As String _
                                       , ByVal Analytic2 As String _
                                       , ByVal CurrCode As String _
                                       , ByRef dRemCurr As Decimal _
                                       , ByRef dRemNCC As Decimal) As Boolean

        ' Returns remainders of the given synthetic account by Synthetic + Partner + Analytic1 + Analytic2
        ExistRemByAnalytics = False

        Using mySQLCmd As New SqlClient.SqlCommand()
            With mySQLCmd

                .Connection = myBOS.Connection()
                .CommandTimeout = myBOS.ReportQueryTimeout

                ' Every branch below appends a WHERE and a GROUP BY, so each row returned here is
                ' one currency with its summed national (REM) and currency (CURREM) remainders.
                .CommandText = _
                "    SELECT fCUR, " & _
                " Sum(fREM) AS REM," & _
                " Sum(fCURREM) AS CURREM " & _
                "    FROM ACCREST "                        ' Char

                ' The nested tests form a grid of the cases: partner given or -1, Analytic1 blank
                ' or not, Analytic2 blank or not. Example: intPartID = -1, Analytic1 = "" and
                ' Analytic2 = "X" give WHERE fACC = @Acc AND fANALYTIC2 = @Analytic2 GROUP BY
                ' fCUR.
                If Not String.IsNullOrWhiteSpace(SyntheticAcc) Then
                    ' A partner ID of -1 means "no partner filter", so fPARTID is left out and
                    ' @PartID is never added.
                    If intPartID = -1 Then
                        If String.IsNullOrWhiteSpace(Analytic1) Then
                            If String.IsNullOrWhiteSpace(Analytic2) Then
                                .CommandText &= _
                                "   WHERE fACC = @Acc" & _
                                "    GROUP BY fCUR "
                            Else
                                .CommandText &= _
                                "   WHERE fACC = @Acc AND fANALYTIC2 = @Analytic2" & _
                                "    GROUP BY fCUR "
                                .Parameters.Add("@Analytic2", SqlDbType.NVarChar, 12).Value = Analytic2
                            End If

                        Else

                            If String.IsNullOrWhiteSpace(Analytic2) Then
                                .CommandText &= _
                                "   WHERE fACC = @Acc AND fANALYTIC1 = @Analytic1" & _
                                "    GROUP BY fCUR "

                            Else
                                .CommandText &= _
                                "   WHERE fACC = @Acc AND fANALYTIC1 = @Analytic1 AND fANALYTIC2 = @Analytic2" & _
                                "    GROUP BY fCUR "
                                .Parameters.Add("@Analytic2", SqlDbType.NVarChar, 12).Value = Analytic2

                            End If

                            .Parameters.Add("@Analytic1", SqlDbType.NVarChar, 12).Value = Analytic1

                        End If

                    Else

                        If String.IsNullOrWhiteSpace(Analytic1) Then
                            If String.IsNullOrWhiteSpace(Analytic2) Then
                                ' This branch also groups by fACC. The WHERE already fixes fACC to
                                ' a single value, so it still yields one row per currency, like
                                ' the other branches.
                                .CommandText &= _
                                "   WHERE fACC = @Acc AND fPARTID = @PartID" & _
                                "    GROUP BY fACC, fCUR "
                            Else
                                .CommandText &= _
                                "   WHERE fACC = @Acc AND fPARTID = @PartID AND fANALYTIC2 = @Analytic2" & _
                                "    GROUP BY fCUR "
                                .Parameters.Add("@Analytic2", SqlDbType.NVarChar, 12).Value = Analytic2

                            End If

                        Else
                            If String.IsNullOrWhiteSpace(Analytic2) Then
                                .CommandText &= _
                                "   WHERE fACC = @Acc AND fPARTID = @PartID AND fANALYTIC1 = @Analytic1" & _
                                "    GROUP BY fCUR "
                            Else
                                .CommandText &= _
                                "   WHERE fACC = @Acc AND fPARTID = @PartID " & _
                                "          AND fANALYTIC1 = @Analytic1 AND fANALYTIC2 = @Analytic2" & _
                                "    GROUP BY fCUR "
                                .Parameters.Add("@Analytic2", SqlDbType.NVarChar, 12).Value = Analytic2

                            End If

                            .Parameters.Add("@Analytic1", SqlDbType.NVarChar, 12).Value = Analytic1
                        End If

                        .Parameters.Add("@PartID", SqlDbType.Int).Value = intPartID

                    End If
                Else
                    ' A blank account skips every other criterion as well, partner and analytics
                    ' included, and sums the whole ACCREST table per currency.
                    .CommandText &= "    GROUP BY fCUR "
                End If

                ' SqlClient binds parameters by name, so adding @Acc last and adding @Analytic1
                ' after @Analytic2 above does not affect which values reach the query.
                .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = SyntheticAcc

                Using dr As SqlClient.SqlDataReader = .ExecuteReader()
                    With dr
                        Dim colCur As Integer = .GetOrdinal("fCUR")
                        Dim colRemCurr As Integer = .GetOrdinal("CURREM")
                        Dim colRem As Integer = .GetOrdinal("REM")

                        ExistRemByAnalytics = .HasRows

                        While .Read()
                            If (String.IsNullOrWhiteSpace(CurrCode) OrElse _
                                .GetString(colCur).Trim() = CurrCode) Then
                                dRemCurr += .GetDecimal(colRemCurr)
                                dRemNCC += .GetDecimal(colRem)
                            End If
                        End While
                    End With ' dr
                End Using ' dr
            End With ' mySQLCmd
        End Using ' mySQLCmd

    End Function

#End Region

    ''' <summary>
    ''' Lists the distinct account and currency pairs that have ACCREST rows for a partner. An
    ''' optional currency filter is applied in the loop rather than in SQL. The result is a new
    ''' list, which is empty when nothing matches. Each entry carries only AccCode and CurrCode.
    ''' </summary>
    Public Function GetPartnerRemainsRows(ByVal intPartID As Integer, ByVal CurrCode As String) As List(Of ListOfSelectedSyntheticAccAndPartnerAndCurrCode)

        ' Returns the list of remained rows by given partner
        Dim ListOfSelectedAccAndPartnerAndCurrCode As New List(Of BusinessObjects.ListOfSelectedSyntheticAccAndPartnerAndCurrCode)

        Dim ListOfSelectedRow As ListOfSelectedSyntheticAccAndPartnerAndCurrCode

        Using mySQLCmd As New SqlClient.SqlCommand()
            With mySQLCmd
                .Connection = myBOS.Connection

                .CommandText = _
                " SELECT DISTINCT fACC, fCUR " & _
                " FROM ACCREST " & _
                " WHERE fPARTID = @PartID "           ' Integer

                .Parameters.Add("@PartID", SqlDbType.Int).Value = intPartID

                Using dr As SqlClient.SqlDataReader = .ExecuteReader
                    With dr
                        Dim colAcc As Integer = .GetOrdinal("fACC")
                        Dim colCur As Integer = .GetOrdinal("fCUR")

                        While .Read
                            ' The comparison uses the trimmed fCUR, but CurrCode stores the raw
                            ' column value. Any padding the column holds therefore stays in the
                            ' entry.
                            If (String.IsNullOrWhiteSpace(CurrCode) OrElse _
                                .GetString(colCur).Trim() = CurrCode) Then
                                ListOfSelectedRow = New ListOfSelectedSyntheticAccAndPartnerAndCurrCode
                                ListOfSelectedRow.AccCode = .GetString(colAcc)
                                ListOfSelectedRow.CurrCode = .GetString(colCur)
                                ListOfSelectedAccAndPartnerAndCurrCode.Add(ListOfSelectedRow)
                            End If

                        End While ' .Read()
                    End With ' dr
                End Using ' dr
            End With ' mySQLCmd
        End Using ' mySQLCmd

        Return ListOfSelectedAccAndPartnerAndCurrCode
    End Function

    ''' <summary>
    ''' Reads the expense method from the in-memory materials cache rather than from the database,
    ''' so no SqlCommand is used here.
    ''' </summary>
    Public Function GetMaterialExpMethodByID(ByVal MTID As Integer) As String

        ' Returns ExpenseMetod value of Material ByID
        Dim MaterialsRow As QuataVik.Accountant.BusinessObjects.Directories.MaterialsCacheRow = Nothing

        ' Get ExpMethod Value From Materials Cache
        MaterialsRow = myBOS.Cache.Materials.GetMaterialByID(MTID, True)

        ' An ID the cache does not know gives an empty string, so callers cannot tell "unknown
        ' material" apart from an empty method.
        Return If(MaterialsRow Is Nothing, "", MaterialsRow.ExpenseMethod)
    End Function

    ''' <summary>
    ''' Tests whether any MATERIALS row has the given code. IF EXISTS stops at the first match and
    ''' always returns exactly one scalar, 1 or 0.
    ''' </summary>
    Public Function MaterialExists(ByVal MaterialCode As String) As Boolean

        ' Returns a boolean value indicating whether the Material with given code exists or not
        Using mySQLCmd As New SqlClient.SqlCommand
            With mySQLCmd

                .Connection = myBOS.Connection()             ' SqlClient.SqlConnection

                .CommandText = _
                " IF EXISTS(SELECT * FROM MATERIALS " & _
                " WHERE fMTCODE = @MTCode ) " & _
                " SELECT 1" & _
                " ELSE" & _
                " SELECT 0 "                                  ' String


                .Parameters.Add("@MTCode", SqlDbType.NVarChar, 20).Value = MaterialCode

                ' The scalar is 1 or 0 from the SELECT, so CShort never meets a NULL here and the
                ' result reduces to the "greater than 0" test.
                MaterialExists = CShort(.ExecuteScalar()) > 0

            End With ' mySQLCmd
        End Using ' mySQLCmd

    End Function

    ''' <summary>
    ''' True when the material has at least one MTHI row whose fACC is blank after trimming spaces
    ''' on both sides.
    ''' </summary>
    Public Function ExistsSyntAccMTHI(ByVal intMTID As Integer) As Boolean

        ' Returns a boolean value indicating whether a materials history row without a synthetic account exists
        Using mySQLCmd As New SqlClient.SqlCommand
            With mySQLCmd
                .Connection = myBOS.Connection()             ' SqlClient.SqlConnection

                ' In SQL, RTRIM(LTRIM(NULL)) is NULL and NULL = '' is not true, so rows with a
                ' NULL fACC are not counted, only empty or all-space values.
                .CommandText = _
                " IF EXISTS(SELECT * FROM MTHI " & _
                " WHERE fMTID = @MTID AND RTRIM(LTRIM(fACC)) = '') " & _
                " SELECT 1" & _
                " ELSE SELECT 0 "                                  ' String


                .Parameters.Add("@MTID", SqlDbType.Int).Value = intMTID

                ExistsSyntAccMTHI = CShort(.ExecuteScalar()) > 0

            End With ' mySQLCmd
        End Using ' mySQLCmd

    End Function

    ''' <summary>
    ''' Looks up the destination material of the complect whose source is the given service or
    ''' material. The result is True together with the destination ID, or False.
    ''' </summary>
    Public Function ExistInMTCOMPLECTS(ByVal ServID_Or_MTID As Integer _
                                     , ByVal IsForMT As Boolean _
                                     , ByRef intComplectMTID As Integer) As Boolean
        ' Returns boolean value indicating wether the ServID Or MaterialID presents in complect table
        Using myIDBCmdSubSel As New SqlClient.SqlCommand()
            With myIDBCmdSubSel
                .Connection = myBOS.Connection()
                .CommandTimeout = myBOS.ReportQueryTimeout

                .CommandText = _
                " SELECT TOP(1) fMTDESTID" & _
                " FROM MTCOMPLECTS " & _
                " WHERE fMTSOURCEID = @ServID_Or_MTID AND fTYPE = @Type "                         ' String

                .Parameters.Add("@ServID_Or_MTID", SqlDbType.Int).Value = ServID_Or_MTID
                ' fTYPE '1' marks a material source and '2' a service source, so the same source
                ' ID can appear under both types.
                .Parameters.Add("@Type", SqlDbType.Char, 1).Value = If(IsForMT, "1", "2")

                Using drComplects As SqlClient.SqlDataReader = .ExecuteReader
                    With drComplects
                        If .Read Then
                            ' intComplectMTID is written only when a row is found. On False it
                            ' keeps whatever value the caller passed in. Without an ORDER BY,
                            ' TOP(1) leaves unspecified which row is read when several match.
                            intComplectMTID = .GetInt32(.GetOrdinal("fMTDESTID"))
                            Return True
                        Else
                            Return False
                        End If
                    End With ' .drComplects 
                End Using ' .drComplects 
            End With ' myIDBCmdSubSel
        End Using ' myIDBCmdSubSel
    End Function

    ''' <summary>
    ''' Checks whether an item of the given type is mapped in PARTNERSMT and, if so, returns the
    ''' partner of one mapping through PartID. PartID is left unchanged when there is no mapping.
    ''' With several mappings, TOP(1) without an ORDER BY does not fix which partner is returned.
    ''' </summary>
    Public Function ExistInPartnersMT(ByVal ItemType As String _
                                    , ByVal ItemID As Integer _
                                    , ByRef PartID As Integer) As Boolean

        ' Returns True if the item exists in PartnerMT table and the partner ID is returned
        Using myIDKCmdSubSel As New SqlClient.SqlCommand()
            With myIDKCmdSubSel
                .Connection = myBOS.Connection()
                .CommandTimeout = myBOS.ReportQueryTimeout

                .CommandText = _
                " SELECT TOP(1) fPARTID" & _
                " FROM PARTNERSMT " & _
                " WHERE fITEMID = @ItemID AND fTYPE = @Type "

                .Parameters.Add("@Type", SqlDbType.Char, 1).Value = ItemType
                .Parameters.Add("@ItemID", SqlDbType.Int).Value = ItemID

                Using drPartnersMT As SqlClient.SqlDataReader = .ExecuteReader
                    With drPartnersMT
                        If .Read Then
                            PartID = .GetInt32(.GetOrdinal("fPARTID"))
                            Return True
                        Else
                            Return False
                        End If
                    End With ' drPartnersMT
                End Using ' drPartnersMT
            End With ' myIDKCmdSubSel
        End Using ' myIDKCmdSubSel
    End Function

    ''' <summary>
    ''' Finds a partner's mapping for one of its own item codes and returns the internal type, item
    ''' ID and conversion coefficient as a PartnerMTRow, or Nothing when there is no mapping.
    ''' PartItemCode is not filled in by this overload.
    ''' </summary>
    Public Function GetMTFromMapping(ByVal PartID As Integer _
                                   , ByVal PartMTCode As String _
                                   , ByVal UnitID As Short _
                                   , ByVal UnitName As String) As Directories.PartnerMTRow
        Using myIDBCmdSubSel As New SqlClient.SqlCommand()
            With myIDBCmdSubSel

                .Connection = myBOS.Connection

                .CommandText = _
                " SELECT fTYPE, fITEMID, fCOEFF" & _
                " FROM PARTNERSMT " & _
                " WHERE fPARTID = @PartID AND fPARTITEMCODE = @PartItemCode "

                .Parameters.Add("@PartID", SqlDbType.Int).Value = PartID
                ' The partner code is trimmed before binding, so PartMTCode must not be Nothing,
                ' and the stored fPARTITEMCODE has to match the trimmed value.
                .Parameters.Add("@PartItemCode", SqlDbType.NVarChar, 60).Value = PartMTCode.Trim()

                ' A UnitID of 0 means the unit is identified by its name. Any other value matches
                ' fPARTITEMUNITID instead, and the name argument is then ignored.
                If UnitID = 0 Then
                    .CommandText &= " AND fPARTITEMUNITNAME = @UnitName "
                    .Parameters.Add("@UnitName", SqlDbType.NVarChar, 50).Value = UnitName
                Else
                    .CommandText &= " AND fPARTITEMUNITID = @UnitID "
                    .Parameters.Add("@UnitID", SqlDbType.SmallInt).Value = UnitID
                End If

                Using drPartnersMT As SqlClient.SqlDataReader = .ExecuteReader
                    With drPartnersMT
                        ' Only the first row is read. If the code and unit match several mappings,
                        ' the rest are ignored, and no ORDER BY decides which one comes first.
                        If .Read Then
                            Return New Directories.PartnerMTRow With {.Type = drPartnersMT.GetString(drPartnersMT.GetOrdinal("fTYPE")) _
                                                                , .ItemID = drPartnersMT.GetInt32(drPartnersMT.GetOrdinal("fITEMID")) _
                                                                , .Coeff = drPartnersMT.GetDecimal(drPartnersMT.GetOrdinal("fCOEFF"))}
                        Else
                            Return Nothing
                        End If

                    End With ' drPartnersMT
                End Using ' drPartnersMT
            End With ' myIDBCmdSubSel
        End Using ' myIDBCmdSubSel

    End Function

    ''' <summary>
    ''' Overload for when only the partner's item caption is known: it matches on partner, item
    ''' type, caption and unit name. It also returns the partner's own item code, which the
    ''' code-based overload does not.
    ''' </summary>
    Public Function GetMTFromMapping(ByVal PartID As Integer _
                                      , ByVal ItemType As String _
                                      , ByVal ItemName As String _
                                      , ByVal UnitName As String) As Directories.PartnerMTRow
        Using myIDBCmdSubSel As New SqlClient.SqlCommand()
            With myIDBCmdSubSel
                .Connection = myBOS.Connection

                .CommandText = _
                " SELECT TOP(1) fTYPE, fPARTITEMCODE, fITEMID, fCOEFF " & _
                " FROM PARTNERSMT " & _
                " WHERE fPARTID = @PartID AND fTYPE = @Type " & _
                "   AND UPPER(RTRIM(LTRIM(fPARTITEMCAPTION))) = @PartItemCaption " & _
                "   AND fPARTITEMUNITNAME = @UnitName "

                .Parameters.Add("@PartID", SqlDbType.Int).Value = PartID
                .Parameters.Add("@Type", SqlDbType.Char, 1).Value = ItemType
                ' The caption match ignores case and outer spaces on both sides. Example: ItemName
                ' "  Steel bar " is bound as "STEEL BAR" and matches a stored fPARTITEMCAPTION of
                ' " steel Bar". ItemName must not be Nothing because Trim is called on it.
                .Parameters.Add("@PartItemCaption", SqlDbType.NVarChar, 150).Value = ItemName.Trim().ToUpper()
                .Parameters.Add("@UnitName", SqlDbType.NVarChar, 50).Value = UnitName

                Using drPartnersMT As SqlClient.SqlDataReader = .ExecuteReader
                    With drPartnersMT
                        If .Read Then
                            Return New Directories.PartnerMTRow With {.Type = drPartnersMT.GetString(drPartnersMT.GetOrdinal("fTYPE")) _
                                                                , .PartItemCode = drPartnersMT.GetString(drPartnersMT.GetOrdinal("fPARTITEMCODE")) _
                                                                , .ItemID = drPartnersMT.GetInt32(drPartnersMT.GetOrdinal("fITEMID")) _
                                                                , .Coeff = drPartnersMT.GetDecimal(drPartnersMT.GetOrdinal("fCOEFF"))}
                        Else
                            Return Nothing
                        End If

                    End With ' drPartnersMT
                End Using ' drPartnersMT
            End With ' myIDBCmdSubSel
        End Using ' myIDBCmdSubSel

    End Function

    ''' <summary>
    ''' For a service, only QWHI is checked. For a material, MTHI is checked first and SALES rows
    ''' with item type '1' second, and the method returns True as soon as either has a row.
    ''' </summary>
    Public Function ExistInHIOrREST(ByVal MTID As Integer, ByVal bForMaterial As Boolean) As Boolean

        ' Returns boolean value indicating whether the material Or service exists in its history table or, for a material, in sales
        Dim ItType As String = If(bForMaterial, "MTHI", "QWHI")

        Using mySQLCmd As New SqlClient.SqlCommand
            With mySQLCmd

                .Connection = myBOS.Connection()
                .CommandTimeout = myBOS.ReportQueryTimeout

                .CommandText = _
                " IF EXISTS(SELECT * FROM " & ItType & _
                " WHERE fMTID = @MTID ) " & _
                " SELECT 1" & _
                " ELSE" & _
                " SELECT 0 "                                  ' String

                .Parameters.Add("@MTID", SqlDbType.Int).Value = MTID

                If CShort(.ExecuteScalar()) > 0 Then
                    Return True
                ElseIf bForMaterial Then
                    ' The same command is reused. @MTID is still in its Parameters collection, so
                    ' only @ItemType has to be added for the SALES query.
                    .CommandText = _
                    " IF EXISTS(SELECT * FROM SALES " & _
                    " WHERE fITEMTYPE = @ItemType AND fITEMID = @MTID ) " & _
                    " SELECT 1" & _
                    " ELSE" & _
                    " SELECT 0 "                                  ' String

                    ' Item type '1' matches the material code used by fTYPE in ExistInMTCOMPLECTS,
                    ' so service sales with the same ID are not counted.
                    .Parameters.Add("@ItemType", SqlDbType.Char, 1).Value = CStr(1)

                    If CShort(.ExecuteScalar()) > 0 Then
                        Return True
                    End If
                End If

                Return False

            End With ' mySQLCmd
        End Using ' mySQLCmd

    End Function

    ''' <summary>
    ''' Checks the lots table before an average-cost calculation: PARTIES for a material, QWPARTIES
    ''' for a service. It returns True when at least one row exists for the ID.
    ''' </summary>
    Public Function ExistPartiesRowForAverage(ByVal MTID As Integer, ByVal bForMaterial As Boolean) As Boolean

        ' Returns boolean value indicating whether the Parties row exists before average calculation
        Dim ItType As String = If(bForMaterial, "PARTIES", "QWPARTIES")

        Using mySQLCmd As New SqlClient.SqlCommand
            With mySQLCmd

                .Connection = myBOS.Connection

                .CommandText = _
                " IF EXISTS (SELECT * FROM " & ItType & _
                " WHERE fMTID = @MTID )" & _
                " SELECT 1 ELSE SELECT 0 "

                .Parameters.Add("@MTID", SqlDbType.Int).Value = MTID

                Return CShort(.ExecuteScalar()) > 0

            End With ' mySQLCmd
        End Using ' mySQLCmd

    End Function
#Region "Price"

    ''' <summary>
    ''' Counts the distinct price dates for a service or material. With no dates it returns True and
    ''' adds nothing. With exactly one date it appends every price row of that date to
    ''' PriceListsRowColls and returns True. With two or more dates it returns False and leaves the
    ''' list untouched.
    ''' </summary>
    Public Function IsAloneOrAbsentPricesByDate(ByVal IsServicePriceList As Boolean _
                                              , ByVal ServID_Or_MTID As Integer _
                                              , ByVal PriceListsRowColls As List(Of Directories.PriceListsRow)) As Boolean
        ' The table and key column names come from two fixed pairs because SQL identifiers cannot
        ' be passed as parameters. Only the ID itself is bound.
        Dim ItType As String = If(IsServicePriceList, "SERVPRICELIST", "MTPRICELIST")
        Dim Criteria As String = If(IsServicePriceList, "fSERVID", "fMTID")
        Dim priceListsRow As Directories.PriceListsRow

        Using mySQLCmd As New SqlClient.SqlCommand()
            With mySQLCmd

                .Connection = myBOS.Connection

                .CommandText = _
                 " SELECT count(Distinct fDATE) " & _
                 " FROM " & ItType & _
                 " WHERE " & Criteria & " = @ServID_Or_MTID "

                .Parameters.Add("@ServID_Or_MTID", SqlDbType.Int).Value = ServID_Or_MTID

                Dim cnt As Int32 = CInt(.ExecuteScalar())

                ' When cnt is 1, all rows belong to one date. Prices on that date in two
                ' currencies, for example, give cnt 1 and add two rows to the caller's list. The
                ' second query reuses the @ServID_Or_MTID parameter that is already bound.
                If cnt = 1 Then

                    .CommandText = _
                     " SELECT * " & _
                     " FROM " & ItType & _
                     " WHERE " & Criteria & " = @ServID_Or_MTID "

                    Using drPriceList As SqlClient.SqlDataReader = .ExecuteReader
                        Dim colDate As Integer = drPriceList.GetOrdinal("fDATE")
                        Dim colType As Integer = drPriceList.GetOrdinal("fTYPE")
                        Dim colCurrency As Integer = drPriceList.GetOrdinal("fCUR")
                        Dim colPrice As Integer = drPriceList.GetOrdinal("fPRICE")
                        Dim colTS As Integer = drPriceList.GetOrdinal("fTS")

                        While drPriceList.Read
                            priceListsRow = New Directories.PriceListsRow
                            priceListsRow.Date = drPriceList.GetDateTime(colDate)
                            priceListsRow.Type = drPriceList.GetString(colType)
                            priceListsRow.CurrCode = drPriceList.GetString(colCurrency)
                            priceListsRow.Price = drPriceList.GetDecimal(colPrice)
                            ' GetBytes copies the 8-byte fTS value into the array held by
                            ' priceListsRow.TS. That array must already exist with room for 8
                            ' bytes for the timestamp to be captured.
                            drPriceList.GetBytes(colTS, 0, priceListsRow.TS, 0, 8)
                            PriceListsRowColls.Add(priceListsRow)
                        End While ' .Read
                    End Using ' drPriceList
                End If

                ' cnt < 2 merges the "no prices" and "single date" cases into True. A caller that
                ' needs to tell them apart must check whether rows were added to the list.
                Return cnt < 2
            End With ' mySQLCmd
        End Using ' mySQLCmd

    End Function

#End Region
End Class
