' Reads account remains ("ACCREST") and partner directory data from SQL Server to produce partner
' lists and balances for account reports. GetPartRemFullByAcc builds the list of partners posted
' to an account and fills each row's balance through a per-partner balance call. The GetRemBy*
' routines share one scheme: zero both outputs, let an ExistRemBy* call fill them, then run a
' "turnover up to date" stored procedure and subtract its summed SUMM and CURSUMM columns. Every
' query opens its own command on myBOS.Connection() and uses myBOS.ReportQueryTimeout, except
' GetPartnersListByModifiedDay, which keeps the command's default timeout.
Imports QuataVik.Accountant.BusinessObjects.Reports



Partial Public Class CommonServices
    Inherits QuataVik.Core.CommonServicesBase

#Region "Partners"

    ''' <summary>
    ''' Returns one row per distinct analytic-2 code found in ACCREST for the given account and
    ''' analytic-1 code, with its caption from ANALYTICGROUPS2, optionally limited to one currency
    ''' and ordered by code descending.
    ''' </summary>
    Private Function GetAnalytic2sListByAccAndAnalytic1(ByVal SyntheticAcc As String, ByVal Analytic1 As String, ByVal CurrCode As String) As List(Of PartnersRemainsDataProvider.DataRow)
        Dim List As New List(Of PartnersRemainsDataProvider.DataRow)
        Dim newItem As PartnersRemainsDataProvider.DataRow
        Using com As New SqlClient.SqlCommand
            With com
                .Connection = myBOS.Connection()
                .CommandTimeout = myBOS.ReportQueryTimeout

                ' with(nolock) reads without shared locks, so rows being changed by other
                ' transactions can be seen. GROUP BY on code and caption collapses the many
                ' ACCREST rows of one analytic-2 code into a single result row.
                .CommandText = "SELECT ACCREST.fANALYTIC2 AS fCODE " +
                        " ,  " +
                        "   ANALYTIC2.fCAPTION " +
                    " FROM ACCREST with(nolock) " +
                    " INNER JOIN ANALYTICGROUPS2 AS ANALYTIC2 with(nolock) ON (ACCREST.fANALYTIC2 = ANALYTIC2.fCODE) " +
                    " WHERE ACCREST.fACC = @Acc And ACCREST.fANALYTIC1 = @Analytic1 "

                ' Text commands bind parameters by name, so @Acc can be added after the optional
                ' clauses and still match its placeholder.
                .Parameters.Add("@Analytic1", SqlDbType.NVarChar, 12).Value = Analytic1

                ' A blank or whitespace currency code adds no filter, so rows in every currency
                ' contribute codes.
                If Not String.IsNullOrWhiteSpace(CurrCode) Then
                    .CommandText += " And ACCREST.fCUR = @Cur "
                    .Parameters.Add("@Cur", SqlDbType.NChar, 3).Value = CurrCode
                End If


                ' GROUP BY and ORDER BY are appended only after the optional currency condition,
                ' so that condition stays inside the WHERE clause.
                .CommandText &= " GROUP BY ACCREST.fANALYTIC2, ANALYTIC2.fCAPTION " &
                    " ORDER BY ACCREST.fANALYTIC2 DESC"

                .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = SyntheticAcc
                Using dataReader As SqlClient.SqlDataReader = .ExecuteReader
                    With dataReader
                        Dim ord_fCODE As Integer = .GetOrdinal("fCODE")
                        Dim ord_fCAPTION As Integer = .GetOrdinal("fCAPTION")
                        While .Read
                            ' These rows carry no partner, so PartID is set to -1.
                            ' GetRemByPartAndAnalytics treats that value as "no partner".
                            newItem = New PartnersRemainsDataProvider.DataRow(Nothing)
                            newItem.PartID = -1
                            newItem.AccountCode = SyntheticAcc
                            newItem.Analytic2Code = .GetString(ord_fCODE)
                            newItem.Analytic2Caption = .GetString(ord_fCAPTION)
                            List.Add(newItem)
                        End While
                    End With
                End Using
            End With
        End Using
        Return List
    End Function

    ''' <summary>
    ''' Same as GetAnalytic2sListByAccAndAnalytic1, but it also requires fPARTID to equal PartID.
    ''' Each returned row carries that partner's ID instead of -1.
    ''' </summary>
    Private Function GetAnalytic2sListByAccAndAnalytic1AndPartner(ByVal SyntheticAcc As String, ByVal PartID As Integer, ByVal Analytic1 As String, ByVal CurrCode As String) As List(Of PartnersRemainsDataProvider.DataRow)
        Dim List As New List(Of PartnersRemainsDataProvider.DataRow)
        Dim newItem As PartnersRemainsDataProvider.DataRow
        Using com As New SqlClient.SqlCommand
            With com
                .Connection = myBOS.Connection()
                .CommandTimeout = myBOS.ReportQueryTimeout

                .CommandText = "SELECT ACCREST.fANALYTIC2 AS fCODE " +
                        " ,  " +
                        "   ANALYTIC2.fCAPTION " +
                    " FROM ACCREST with(nolock) " +
                    " INNER JOIN ANALYTICGROUPS2 AS ANALYTIC2 with(nolock) ON (ACCREST.fANALYTIC2 = ANALYTIC2.fCODE) " +
                    " WHERE ACCREST.fACC = @Acc And ACCREST.fANALYTIC1 = @Analytic1 And fPARTID = @PartID "

                .Parameters.Add("@Analytic1", SqlDbType.NVarChar, 12).Value = Analytic1
                ' fPARTID is unqualified in the WHERE clause. It resolves to ACCREST only as long
                ' as ANALYTICGROUPS2 has no column of that name.
                .Parameters.Add("@PartID", SqlDbType.Int).Value = PartID

                If Not String.IsNullOrWhiteSpace(CurrCode) Then
                    .CommandText += " And ACCREST.fCUR = @Cur "
                    .Parameters.Add("@Cur", SqlDbType.NChar, 3).Value = CurrCode
                End If


                .CommandText &= " GROUP BY ACCREST.fANALYTIC2, ANALYTIC2.fCAPTION " &
                    " ORDER BY ACCREST.fANALYTIC2 DESC"

                .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = SyntheticAcc
                Using dataReader As SqlClient.SqlDataReader = .ExecuteReader
                    With dataReader
                        Dim ord_fCODE As Integer = .GetOrdinal("fCODE")
                        Dim ord_fCAPTION As Integer = .GetOrdinal("fCAPTION")
                        While .Read
                            newItem = New PartnersRemainsDataProvider.DataRow(Nothing)
                            newItem.PartID = PartID
                            newItem.AccountCode = SyntheticAcc
                            newItem.Analytic2Code = .GetString(ord_fCODE)
                            newItem.Analytic2Caption = .GetString(ord_fCAPTION)
                            List.Add(newItem)
                        End While
                    End With
                End Using
            End With
        End Using
        Return List
    End Function

    ''' <summary>
    ''' Gets the distinct partners posted to the account, optionally in one currency, and fills each
    ''' row's RemDbNCC and RemDbCurr with that partner's balance at dRemDate.
    ''' </summary>
    Public Function GetPartRemFullByAcc(ByVal SyntheticAcc As String, ByVal dRemDate As Date, ByVal CurrCode As String) As List(Of PartnersRemainsDataProvider.DataRow)
        Dim List As List(Of PartnersRemainsDataProvider.DataRow) = GetPartnersListByAcc(SyntheticAcc, CurrCode)
        ' The same two variables are reused for every partner. Each row takes whatever values
        ' GetRemByPartner leaves in them for that partner.
        Dim dRemCurr, dRemNCC As Decimal
        For Each item As PartnersRemainsDataProvider.DataRow In List
            Call GetRemByPartner(SyntheticAcc, item.PartID, CurrCode, dRemDate, dRemCurr, dRemNCC)
            item.RemDbNCC = dRemNCC
            item.RemDbCurr = dRemCurr
        Next
        Return List
    End Function

    ''' <summary>
    ''' Returns full partner directory rows whose latest change-log date is recent enough. The
    ''' window is either since LastModified or within the last Minutes minutes. Results can be
    ''' narrowed to a partner group (including its subgroups) and to a caption substring, ordered by
    ''' partner code.
    ''' </summary>
    Public Function GetPartnersListByModifiedDay(ByVal Group As String, ByVal LikeName As String, ByVal LastModified As Date, _
                        ByVal Minutes As Int16) As System.Collections.Generic.List(Of QuataVik.Accountant.BusinessObjects.Directories.PartnersRow)

        Dim List As New Generic.List(Of QuataVik.Accountant.BusinessObjects.Directories.PartnersRow)
        Dim NewItem As New QuataVik.Accountant.BusinessObjects.Directories.PartnersRow(Nothing)
        Dim idOfPartID As Int32
        Dim idOfPartCode As Int32
        Dim idOfCaption As Int32
        Dim idOfFullCaption As Int32
        Dim idOfSettlAcc As Int32
        Dim idOfMainAIM As Int32
        Dim idOfPhone As Int32
        Dim idOfEMail As Int32
        Dim idOfType As Int32

        Dim idOfForeign As Int32
        Dim idOfVATPayer As Int32
        Dim idOfTaxCode As Int32
        Dim idOfAddress As Int32
        Dim idOfBusinessAddress As Int32
        Dim idOfManagerFIO As Int32
        Dim idOfManagerPost As Int32
        Dim idOfChiefaccFIO As Int32
        Dim idOfChiefaccPost As Int32
        Dim idOfPartStateRegister As Int32
        Dim idOfPassport As Int32
        Dim idOfContract As Int32
        Dim idOfContractDate As Int32
        Dim idOfActorID As Int32


        Using com As New SqlClient.SqlCommand

        com.Connection = myBOS.Connection()
        ' The CTE keeps the latest fDATE per fITEMID from DIRSLOG, restricted to log rows with fID
        ' = 1. Each partner therefore joins to at most one change date.
        com.CommandText = " WITH MAXLOG AS " & _
        "    ( " & _
        "    SELECT MAX(fDATE) AS fMAXDATE, fITEMID " & _
        "    FROM DIRSLOG " & _
        "    WHERE fID = " & CStr(CByte(1)) & _
        "    GROUP BY fITEMID " & _
        "    ) "

        ' DISTINCT over P.* plus the single per-partner change date returns one row per partner
        ' even when the optional PARTTYPE join is present.
        com.CommandText += " SELECT DISTINCT " & _
                   "  P.* " & _
                   ", MAXLOG.fMAXDATE AS fCHANGEDATE " & _
                   "  FROM PARTNERS AS P "

        ' PARTTYPE is joined only when a group is requested, because only the group filter below
        ' refers to the GR alias.
        If Not String.IsNullOrWhiteSpace(Group) Then
            com.CommandText += "   JOIN PARTTYPE   AS GR ON GR.fCODE=P.fTYPE "
        End If
        ' The outer join leaves fMAXDATE NULL for partners with no log row. The date comparisons
        ' below are never true for NULL, so such partners are not returned.
        com.CommandText += "   LEFT OUTER JOIN MAXLOG " & _
        "                ON (P.fPARTID = MAXLOG.fITEMID) "

        ' Minutes = 0 selects the absolute cutoff LastModified. Any other value measures from the
        ' database server's current time, and LastModified is then ignored.
        If Minutes = 0 Then
            com.CommandText += " WHERE MAXLOG.fMAXDATE >= @LastModified "
            com.Parameters.Add("@LastModified", SqlDbType.DateTime).Value = LastModified
        Else
            com.CommandText += " WHERE MAXLOG.fMAXDATE >= DATEADD(MINUTE, @Minutes, GETDATE()) "
            ' The value is negated so that DATEADD moves back in time. For example, Minutes = 30
            ' sends -30, and rows changed within the last 30 minutes pass.
            com.Parameters.Add("@Minutes", SqlDbType.SmallInt).Value = -Minutes
        End If

        ' The group code is checked against the cached partner groups before the query runs. An
        ' unknown code raises ASException with the trimmed code in the message instead of silently
        ' returning nothing.
        If Not String.IsNullOrWhiteSpace(Group) Then
            Dim PartGroupRow As BusinessObjects.Directories.PartnerGroupRow = _
                myBOS.Cache.PartnerGroup.GetPartnerGroupByCode(Group)
            If PartGroupRow Is Nothing Then
                Throw New QuataVik.Core.ASException(String.Format(Resources.Resources.PartnerGroupCodeNotExist, Group.Trim))
            End If

            ' The condition starts with "And" because both Minutes branches have already added the
            ' WHERE clause. The LIKE pattern is the group's trimmed path followed by "!%". A group
            ' with path "A!B" therefore also matches types whose path starts with "A!B!", such as
            ' "A!B!C".
            com.CommandText += " And (GR.fCODE = @PartGroup Or GR.fPATH Like @Path) "
            com.Parameters.Add("@PartGroup", SqlDbType.NChar, 5).Value = Group
            com.Parameters.Add("@Path", SqlDbType.NVarChar, 50).Value = PartGroupRow.Path.Trim & "!%"
        End If

        ' Case-insensitive substring search: both captions are upper-cased in SQL and the search
        ' text is upper-cased here. The text is wrapped in % so it may appear anywhere in the
        ' caption or full caption.
        If Not String.IsNullOrWhiteSpace(LikeName) Then
            com.CommandText += " And (UPPER(P.fCAPTION) Like @Name  " & _
                                     " Or  UPPER(P.fFULLCAPTION) Like @Name) "
            ' AddWithValue infers the parameter type and size from the .NET string, unlike the
            ' explicitly sized parameters used elsewhere.
            com.Parameters.AddWithValue("@Name", String.Format("%{0}%", LikeName.ToUpper))
        End If

        com.CommandText += " ORDER BY P.fPARTCODE "

        ' Column ordinals are looked up once by name before the loop, so a renamed or missing
        ' column fails here before any row is read.
        Using dataReader As SqlClient.SqlDataReader = com.ExecuteReader()
            With dataReader
                idOfPartID = .GetOrdinal("fPARTID")
                idOfPartCode = .GetOrdinal("fPARTCODE")
                idOfCaption = .GetOrdinal("fCAPTION")
                idOfFullCaption = .GetOrdinal("fFULLCAPTION")
                idOfSettlAcc = .GetOrdinal("fSETTLACC")
                idOfMainAIM = .GetOrdinal("fMAINAIM")
                idOfPhone = .GetOrdinal("fPHONE")
                idOfEMail = .GetOrdinal("fEMAIL")
                idOfType = .GetOrdinal("fTYPE")
                idOfForeign = .GetOrdinal("fFOREIGN")
                idOfVATPayer = .GetOrdinal("fVATPAYER")
                idOfTaxCode = .GetOrdinal("fTAXCODE")
                idOfAddress = .GetOrdinal("fADDRESS")
                idOfBusinessAddress = .GetOrdinal("fBUSINESSADDRESS")
                idOfManagerFIO = .GetOrdinal("fMANAGERFIO")
                idOfManagerPost = .GetOrdinal("fMANAGERPOST")
                idOfChiefaccFIO = .GetOrdinal("fCHIEFACCFIO")
                idOfChiefaccPost = .GetOrdinal("fCHIEFACCPOST")
                idOfPartStateRegister = .GetOrdinal("fPARTSTATEREGISTER")
                idOfPassport = .GetOrdinal("fPASSPORT")
                idOfContract = .GetOrdinal("fCONTRACT")
                idOfContractDate = .GetOrdinal("fCONTRACTDATE")
                idOfActorID = .GetOrdinal("fACTORID")


                While .Read
                    ' A new PartnersRow is created for every record so that each list entry is a
                    ' separate object.
                    NewItem = New QuataVik.Accountant.BusinessObjects.Directories.PartnersRow(Nothing)
                    With NewItem
                        ' The typed getters throw on database NULL. All of these columns must
                        ' therefore hold values, and fCONTRACTDATE is the only one tested for
                        ' NULL.
                        .PartID = dataReader.GetInt32(idOfPartID)
                        .PartCode = dataReader.GetString(idOfPartCode)
                        .Caption = dataReader.GetString(idOfCaption)
                        .FullCaption = dataReader.GetString(idOfFullCaption)
                        .SettlAcc = dataReader.GetString(idOfSettlAcc)
                        .MainAIM = dataReader.GetString(idOfMainAIM)
                        .Phone = dataReader.GetString(idOfPhone)
                        .Email = dataReader.GetString(idOfEMail)
                        .Type = dataReader.GetString(idOfType)
                        .Foreign = dataReader.GetBoolean(idOfForeign)
                        .VATPayer = dataReader.GetBoolean(idOfVATPayer)
                        .TaxCode = dataReader.GetString(idOfTaxCode)
                        .Address = dataReader.GetString(idOfAddress)
                        .BusinessAddress = dataReader.GetString(idOfBusinessAddress)
                        .ManagerFIO = dataReader.GetString(idOfManagerFIO)
                        .ManagerPost = dataReader.GetString(idOfManagerPost)
                        .ChiefaccFIO = dataReader.GetString(idOfChiefaccFIO)
                        .ChiefaccPost = dataReader.GetString(idOfChiefaccPost)
                        .PartStateRegister = dataReader.GetString(idOfPartStateRegister)
                        .Passport = dataReader.GetString(idOfPassport)
                        .Contract = dataReader.GetString(idOfContract)
                        .ActorID = dataReader.GetInt32(idOfActorID)
                        ' A NULL contract date becomes an empty Date? rather than a default date.
                        If dataReader.IsDBNull(idOfContractDate) Then
                            .ContractDate = Nothing
                        Else
                            .ContractDate = CType(dataReader.GetDateTime(idOfContractDate), Date?)
                        End If

                    End With
                    List.Add(NewItem)
                End While
            End With
        End Using

        End Using

        Return List
    End Function

    ''' <summary>
    ''' Lists the distinct partners that have remains rows on the account, optionally in one
    ''' currency, with code and caption from PARTNERS. The list is ordered by partner code
    ''' descending, and the balance fields are left unset for the caller to fill.
    ''' </summary>
    Private Function GetPartnersListByAcc(ByVal SyntheticAcc As String, ByVal CurrCode As String) As List(Of PartnersRemainsDataProvider.DataRow)
        Dim List As New List(Of PartnersRemainsDataProvider.DataRow)
        Dim newItem As PartnersRemainsDataProvider.DataRow
        Using com As New SqlClient.SqlCommand
            With com
                .Connection = myBOS.Connection()
                .CommandTimeout = myBOS.ReportQueryTimeout

                ' Rows whose fPARTID is -1 are excluded, the same value these methods use for "no
                ' partner". The inner join also drops IDs with no PARTNERS record.
                .CommandText = "SELECT ACCREST.fPARTID AS fPARTID" +
                    ", " +
                    "PART.fPARTCODE AS fPARTCODE " +
                    " ,  " +
                    "   PART.fCAPTION AS fPARTCAPTION " +
                    " FROM ACCREST with(nolock) " +
                    " INNER JOIN PARTNERS AS PART with(nolock) ON (ACCREST.fPARTID = PART.fPARTID) " +
                    " WHERE ACCREST.fACC = @Acc And ACCREST.fPARTID <> -1  "

                If Not String.IsNullOrWhiteSpace(CurrCode) Then
                    .CommandText += " And ACCREST.fCUR = @Cur "
                    .Parameters.Add("@Cur", SqlDbType.NChar, 3).Value = CurrCode
                End If


                .CommandText &= " GROUP BY ACCREST.fPARTID, PART.fPARTCODE, PART.fCAPTION " &
                    " ORDER BY PART.fPARTCODE desc"

                .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = SyntheticAcc
                Using dataReader As SqlClient.SqlDataReader = .ExecuteReader
                    With dataReader
                        Dim ord_fPARTID As Integer = .GetOrdinal("fPARTID")
                        Dim ord_fPARTCODE As Integer = .GetOrdinal("fPARTCODE")
                        Dim ord_fPARTCAPTION As Integer = .GetOrdinal("fPARTCAPTION")
                        While .Read
                            newItem = New PartnersRemainsDataProvider.DataRow(Nothing)
                            newItem.AccountCode = SyntheticAcc
                            newItem.PartID = .GetInt32(ord_fPARTID)
                            newItem.PartCode = .GetString(ord_fPARTCODE)
                            newItem.PartCaption = .GetString(ord_fPARTCAPTION)
                            List.Add(newItem)
                        End While
                    End With
                End Using
            End With
        End Using
        Return List
    End Function

    ''' <summary>
    ''' Computes a partner's balance on an account at dRemDate. It subtracts the summed turnover
    ''' returned by a stored procedure from the values ExistRemByPartner leaves in the outputs.
    ''' Passing BaseISN switches to the procedure variant that also takes that identifier.
    ''' </summary>
    Private Sub GetRemByPartnerInner(ByVal SyntheticAcc As String,
                                      ByVal intPartID As Integer, ByVal CurrCode As String,
                                      ByVal dRemDate As Date, ByRef dRemCurr As Decimal, ByRef dRemNCC As Decimal,
                                      Optional ByVal BaseISN As Guid = Nothing)
        Dim iColcur, iColsumm, iColCurSumm As Integer
        Dim dRemTmpCurr, dRemTmpNCC As Decimal
        dRemTmpCurr = 0
        dRemTmpNCC = 0
        dRemCurr = 0
        dRemNCC = 0
        ' CurrCode is trimmed so that the comparison with the trimmed fCUR values below ignores
        ' padding. A Nothing CurrCode fails here with a null reference.
        CurrCode = CurrCode.Trim

        ' A blank account returns both outputs as zero without touching the database.
        If String.IsNullOrWhiteSpace(SyntheticAcc) Then
            Exit Sub
        End If

        ' The outputs are passed to ExistRemByPartner. Only when it returns True is the turnover
        ' query run and subtracted. For example, if it leaves 1000 in dRemNCC and the matching
        ' rows have SUMM 200 and 50, the result is 750. On False, the outputs keep whatever that
        ' call left.
        If ExistRemByPartner(SyntheticAcc, intPartID, CurrCode, dRemCurr, dRemNCC) Then
            Using com As New SqlClient.SqlCommand
                With com
                    .Connection = myBOS.Connection()
                    .CommandTimeout = myBOS.ReportQueryTimeout
                    .CommandType = CommandType.StoredProcedure
                    ' When BaseISN is left at its default, the plain partner procedure is used and
                    ' no @BaseISN parameter is added.
                    If BaseISN = Nothing Then
                        .CommandText = "asp_getTurnUpToDateByPartner"
                    Else
                        .CommandText = "asp_getTurnUpToDateByPartnerForAccNetting"
                        .Parameters.Add("@BaseISN", SqlDbType.UniqueIdentifier).Value = BaseISN
                    End If

                    .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = SyntheticAcc
                    .Parameters.Add("@PartID", SqlDbType.Int).Value = intPartID
                    ' SmallDateTime holds minute precision, so any seconds in dRemDate are rounded
                    ' by the database.
                    .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = dRemDate
                    Using dataReader As SqlClient.SqlDataReader = .ExecuteReader
                        With dataReader
                            iColcur = .GetOrdinal("fCUR")
                            iColsumm = .GetOrdinal("SUMM")
                            iColCurSumm = .GetOrdinal("CURSUMM")
                            While .Read
                                ' A blank currency sums rows of every currency into both totals.
                                ' Otherwise only rows whose trimmed fCUR equals CurrCode count.
                                ' The currency is never sent to the procedure, so this loop is the
                                ' only currency filter.
                                If String.IsNullOrWhiteSpace(CurrCode) OrElse .GetString(iColcur).Trim = CurrCode Then
                                    dRemTmpCurr += .GetDecimal(iColCurSumm)
                                    dRemTmpNCC += .GetDecimal(iColsumm)
                                End If
                            End While
                        End With
                    End Using
                End With
            End Using

            ' The turnover is subtracted from the value ExistRemByPartner produced, not assigned,
            ' so that the two calls together give the result.
            dRemCurr -= dRemTmpCurr
            dRemNCC -= dRemTmpNCC

        End If
    End Sub

    ''' <summary>
    ''' Balance of an account for one analytic-1 code at dRemDate. It uses the same zero,
    ''' ExistRemByAnalytic1, then subtract-turnover scheme as GetRemByPartnerInner, with client-side
    ''' currency filtering.
    ''' </summary>
    Private Sub GetRemByAnalytic1(ByVal SyntheticAcc As String,
                                 ByVal Analytic1 As String,
                                 ByVal CurrCode As String,
                                 ByVal dRemDate As Date,
                                 ByRef dRemCurr As Decimal,
                                 ByRef dRemNCC As Decimal)
        Dim iColcur, iColsumm, iColCurSumm As Integer
        Dim dRemTmpCurr, dRemTmpNCC As Decimal
        dRemTmpCurr = 0
        dRemTmpNCC = 0
        dRemCurr = 0
        dRemNCC = 0
        CurrCode = CurrCode.Trim
        ' A blank account leaves both outputs at zero and skips both the existence check and the
        ' query.
        If String.IsNullOrWhiteSpace(SyntheticAcc) Then
            Return
        End If
        ' Turnover is subtracted only when ExistRemByAnalytic1 returns True. Otherwise the outputs
        ' hold just what that call set.
        If ExistRemByAnalytic1(SyntheticAcc, Analytic1, CurrCode, dRemCurr, dRemNCC) Then
            Using com As New SqlClient.SqlCommand
                With com
                    .Connection = myBOS.Connection()
                    .CommandTimeout = myBOS.ReportQueryTimeout
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_getTurnUpToDateByAccountAndAnalytic1"
                    With .Parameters
                        .Add("@Acc", SqlDbType.NVarChar, 12).Value = SyntheticAcc
                        .Add("@Analytic1", SqlDbType.NVarChar, 12).Value = Analytic1
                        .Add("@Date", SqlDbType.SmallDateTime).Value = dRemDate
                    End With

                    Using dataReader As SqlClient.SqlDataReader = .ExecuteReader
                        With dataReader
                            iColcur = .GetOrdinal("fCUR")
                            iColsumm = .GetOrdinal("SUMM")
                            iColCurSumm = .GetOrdinal("CURSUMM")
                            While .Read
                                ' The same currency rule as the partner variant applies: a blank
                                ' code sums all currencies, and otherwise trimmed codes must match
                                ' exactly.
                                If String.IsNullOrWhiteSpace(CurrCode) OrElse .GetString(iColcur).Trim = CurrCode Then
                                    dRemTmpCurr += .GetDecimal(iColCurSumm)
                                    dRemTmpNCC += .GetDecimal(iColsumm)
                                End If
                            End While
                        End With
                    End Using
                End With
            End Using
            dRemCurr -= dRemTmpCurr
            dRemNCC -= dRemTmpNCC
        End If

    End Sub

    ''' <summary>
    ''' Balance of an account for one analytic-2 code at dRemDate. It follows the same pattern as
    ''' GetRemByAnalytic1, using ExistRemByAnalytic2 and the analytic-2 turnover procedure.
    ''' </summary>
    Private Sub GetRemByAnalytic2(ByVal SyntheticAcc As String, _
                    ByVal Analytic2 As String, _
                    ByVal CurrCode As String, _
                    ByVal dRemDate As Date, _
                    ByRef dRemCurr As Decimal, _
                    ByRef dRemNCC As Decimal)
        Dim iColcur, iColsumm, iColCurSumm As Integer
        Dim dRemTmpCurr, dRemTmpNCC As Decimal
        dRemTmpCurr = 0
        dRemTmpNCC = 0
        dRemCurr = 0
        dRemNCC = 0
        CurrCode = CurrCode.Trim

        If String.IsNullOrWhiteSpace(SyntheticAcc) Then
            Return
        End If

        ' The procedure runs only when ExistRemByAnalytic2 returns True. Its summed turnover is
        ' then taken off the values that call left in the outputs.
        If Me.ExistRemByAnalytic2(SyntheticAcc, Analytic2, CurrCode, dRemCurr, dRemNCC) Then
            Using com As New SqlClient.SqlCommand
                With com
                    .Connection = myBOS.Connection()
                    .CommandTimeout = myBOS.ReportQueryTimeout
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_getTurnUpToDateByAccountAndAnalytic2"
                    With .Parameters
                        .Add("@Acc", SqlDbType.NVarChar, 12).Value = SyntheticAcc
                        .Add("@Analytic2", SqlDbType.NVarChar, 12).Value = Analytic2
                        .Add("@Date", SqlDbType.SmallDateTime).Value = dRemDate
                    End With

                    Using dataReader As SqlClient.SqlDataReader = .ExecuteReader
                        With dataReader
                            iColcur = .GetOrdinal("fCUR")
                            iColsumm = .GetOrdinal("SUMM")
                            iColCurSumm = .GetOrdinal("CURSUMM")
                            While .Read
                                If String.IsNullOrWhiteSpace(CurrCode) OrElse .GetString(iColcur).Trim = CurrCode Then
                                    dRemTmpCurr += .GetDecimal(iColCurSumm)
                                    dRemTmpNCC += .GetDecimal(iColsumm)
                                End If
                            End While
                        End With
                    End Using
                End With
            End Using

            ' Example: if ExistRemByAnalytic2 leaves 300 in dRemCurr and the matching rows'
            ' CURSUMM totals 120, dRemCurr ends at 180.
            dRemCurr -= dRemTmpCurr
            dRemNCC -= dRemTmpNCC

        End If
    End Sub

    ''' <summary>
    ''' Balance for any combination of partner (-1 meaning none), analytic-1 and analytic-2 on an
    ''' account at dRemDate. ExistRemByAnalytics fills the outputs, then the turnover from the
    ''' procedure chosen for that combination is subtracted.
    ''' </summary>
    Public Sub GetRemByPartAndAnalytics(ByVal SyntheticAcc As String, _
                                  ByVal intPartID As Integer, _
                                  ByVal Analytic1 As String, _
                                  ByVal Analytic2 As String, _
                                  ByVal CurrCode As String, _
                                  ByVal dRemDate As Date, _
                                  ByRef dRemCurr As Decimal, _
                                  ByRef dRemNCC As Decimal)
        Dim iColcur, iColsumm, iColCurSumm As Integer
        Dim dRemTmpCurr, dRemTmpNCC As Decimal
        dRemTmpCurr = 0
        dRemTmpNCC = 0
        dRemCurr = 0
        dRemNCC = 0
        CurrCode = CurrCode.Trim

        If String.IsNullOrWhiteSpace(SyntheticAcc) Then
            Return
        End If

        ' The return value is ignored, so unlike the other GetRemBy* routines the turnover query
        ' always runs. It is subtracted from whatever ExistRemByAnalytics left in the outputs.
        Call Me.ExistRemByAnalytics(SyntheticAcc, intPartID, Analytic1, Analytic2, CurrCode, dRemCurr, dRemNCC)

        Using com As New SqlClient.SqlCommand
            With com
                .Connection = myBOS.Connection()
                .CommandTimeout = myBOS.ReportQueryTimeout
                .CommandType = CommandType.StoredProcedure

                ' The procedure depends on which analytics are non-blank. Neither gives the plain
                ' partner procedure, analytic-1 only gives ...Analytic1, analytic-2 only gives
                ' ...Analytic2, and both give ...Analytics. @PartID is added for every partner
                ' case.
                If intPartID <> -1 Then
                    If String.IsNullOrWhiteSpace(Analytic1) AndAlso String.IsNullOrWhiteSpace(Analytic2) Then
                        .CommandText = "asp_getTurnUpToDateByPartner"
                    ElseIf String.IsNullOrWhiteSpace(Analytic2) Then
                        .CommandText = "asp_getTurnUpToDateByPartnerAndAnalytic1"
                        .Parameters.Add("@Analytic1", SqlDbType.NVarChar, 12).Value = Analytic1
                    ElseIf String.IsNullOrWhiteSpace(Analytic1) Then
                        .CommandText = "asp_getTurnUpToDateByPartnerAndAnalytic2"
                        .Parameters.Add("@Analytic2", SqlDbType.NVarChar, 12).Value = Analytic2
                    Else
                        .CommandText = "asp_getTurnUpToDateByPartnerAndAnalytics"
                        .Parameters.Add("@Analytic1", SqlDbType.NVarChar, 12).Value = Analytic1
                        .Parameters.Add("@Analytic2", SqlDbType.NVarChar, 12).Value = Analytic2
                    End If
                    .Parameters.Add("@PartID", SqlDbType.Int).Value = intPartID
                Else
                    ' Without a partner, only the no-analytics case switches to the account-level
                    ' procedure, which gets no @PartID. With any analytic given, the partner
                    ' procedures are still used and receive @PartID = -1. For example, Analytic1 =
                    ' "X" with a blank Analytic2 calls asp_getTurnUpToDateByPartnerAndAnalytic1
                    ' with @PartID -1.
                    If String.IsNullOrWhiteSpace(Analytic1) AndAlso String.IsNullOrWhiteSpace(Analytic2) Then
                        .CommandText = "asp_getTurnUpToDateByAccount"
                    ElseIf String.IsNullOrWhiteSpace(Analytic2) Then
                        .CommandText = "asp_getTurnUpToDateByPartnerAndAnalytic1"
                        .Parameters.Add("@PartID", SqlDbType.Int).Value = intPartID
                        .Parameters.Add("@Analytic1", SqlDbType.NVarChar, 12).Value = Analytic1
                    ElseIf String.IsNullOrWhiteSpace(Analytic1) Then
                        .CommandText = "asp_getTurnUpToDateByPartnerAndAnalytic2"
                        .Parameters.Add("@PartID", SqlDbType.Int).Value = intPartID
                        .Parameters.Add("@Analytic2", SqlDbType.NVarChar, 12).Value = Analytic2
                    Else
                        .CommandText = "asp_getTurnUpToDateByPartnerAndAnalytics"
                        .Parameters.Add("@PartID", SqlDbType.Int).Value = intPartID
                        .Parameters.Add("@Analytic1", SqlDbType.NVarChar, 12).Value = Analytic1
                        .Parameters.Add("@Analytic2", SqlDbType.NVarChar, 12).Value = Analytic2
                    End If
                End If

                ' Stored-procedure parameters are matched by name, so adding @Acc and @Date after
                ' the branch-specific ones does not affect binding.
                .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = SyntheticAcc
                .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = dRemDate
                Using dataReader As SqlClient.SqlDataReader = .ExecuteReader
                    With dataReader
                        iColcur = .GetOrdinal("fCUR")
                        iColsumm = .GetOrdinal("SUMM")
                        iColCurSumm = .GetOrdinal("CURSUMM")
                        While .Read
                            ' Rows are summed only if the currency code is blank or the row's
                            ' trimmed fCUR equals CurrCode. A blank code therefore adds amounts of
                            ' all currencies into dRemCurr.
                            If String.IsNullOrWhiteSpace(CurrCode) OrElse .GetString(iColcur).Trim = CurrCode Then
                                dRemTmpCurr += .GetDecimal(iColCurSumm)
                                dRemTmpNCC += .GetDecimal(iColsumm)
                            End If
                        End While
                    End With
                End Using
            End With
        End Using

        ' Because the query always runs, a partner and analytics combination with no turnover rows
        ' leaves the values from ExistRemByAnalytics unchanged.
        dRemCurr -= dRemTmpCurr
        dRemNCC -= dRemTmpNCC

    End Sub


#End Region  'Partners


End Class
 
