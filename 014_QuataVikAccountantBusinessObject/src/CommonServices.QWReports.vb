' Builds SQL text fragments and report queries over the QWHI movement table, joining materials,
' employees and, optionally, parties and documents. The helper functions in the first region each
' turn a list of column names or values from SplitSelected into a comma-separated SQL fragment.
' CreateRSForQWAvailability assembles a parameterised balance query and hands the unexecuted
' SqlCommand back to its caller. CreateRSForQWTurnOvers runs its own query and groups the rows
' into lists keyed by material, department, employee and party. Both report queries narrow by
' material either through a single ID or through a material group and all of that group's
' descendants.
Imports System.Text
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core
Imports System.Data.SqlClient
Imports QuataVik.Accountant.BusinessObjects.Reports

Partial Public Class CommonServices
    Inherits CommonServicesBase


#Region "Common Functions"

    ''' <summary>
    ''' Appends the MAXDatePrice_t prefix to each item SplitSelected yields and joins the results
    ''' with ", ". For items "3" and "12" the result is "MAXDatePrice_t3, MAXDatePrice_t12". The
    ''' final two characters are cut only when something was built, so an empty list returns "".
    ''' </summary>
    Public Function ConvertValuesToMaxDatePriceColumns(ByVal values As String) As String
        Dim retStr As String = ""
        For Each item As String In values.SplitSelected
            retStr = retStr & "MAXDatePrice_t" & item & ", "
        Next
        If Not String.IsNullOrWhiteSpace(retStr) Then retStr = retStr.Substring(0, retStr.Length - 2)
        Return retStr
    End Function

    ''' <summary>
    ''' Wraps each column in ISNULL and keeps the column's own name as the alias. For column Price
    ''' the result is "ISNULL(Price, 0) AS Price". defaultValue is pasted into the SQL text as
    ''' written, so a string default must carry its own quotes.
    ''' </summary>
    Public Function AddingIsNullClauseToColumns(ByVal columns As String, Optional defaultValue As String = "0") As String
        Dim retStr As String = ""
        For Each item As String In columns.SplitSelected
            retStr = retStr & "ISNULL(" & item & ", " & defaultValue & ") AS " & item & ", "
        Next
        If Not String.IsNullOrWhiteSpace(retStr) Then retStr = retStr.Substring(0, retStr.Length - 2)
        Return retStr
    End Function

    ''' <summary>
    ''' Builds one CASE expression per column and joins them with commas, trimming the trailing
    ''' comma the same way as the other helpers.
    ''' </summary>
    Public Function AddingIsNullSubstringClauseToColumns(ByVal columns As String, Optional defaultValue As String = "0") As String
        Dim retStr As String = ""
        For Each item As String In columns.SplitSelected
            ' Skips the first 8 characters of each value and converts the rest to money; NULL
            ' becomes 0 and defaultValue is not applied. The alias takes the column name from
            ' its 15th character on, so "MAXDatePrice_t3" gives "MaxPrice_t3" and
            ' "MAXDatePrice_t12" gives "MaxPrice_t12". Names shorter than 14 characters throw.
            retStr = retStr & " ( CASE WHEN " & item & " IS NULL THEN 0 " & "ELSE  CONVERT (money , SUBSTRING( " & item & ", 9, LEN(" & item & ") - 8))  END " & ") AS MaxPrice_t" & item.Substring(14) & " , "
        Next
        If Not String.IsNullOrWhiteSpace(retStr) Then retStr = retStr.Substring(0, retStr.Length - 2)
        Return retStr
    End Function


    ''' <summary>
    ''' Aliases each column as aliasPrefix plus the column name. Square brackets are stripped only
    ''' from the alias, so the alias stays a valid identifier while the source reference keeps its
    ''' brackets. For "[Qty]" with prefix "X_" and table "T", the result is "T.[Qty] AS X_Qty".
    ''' </summary>
    Public Function GivingAliasToColumnsByAddingPrefix(ByVal columns As String, ByVal aliasPrefix As String, Optional ByVal tableName As String = "") As String
        Dim retStr As String = ""
        For Each item As String In columns.SplitSelected
            ' The table qualifier is written before every item, not just the first.
            If Not String.IsNullOrWhiteSpace(tableName) Then retStr = retStr & tableName & "."
            retStr = retStr & item & " AS " & aliasPrefix & item.Replace("[", "").Replace("]", "") & ", "
        Next
        If Not String.IsNullOrWhiteSpace(retStr) Then retStr = retStr.Substring(0, retStr.Length - 2)
        Return retStr
    End Function

    ''' <summary>
    ''' Produces a parenthesised OR test that is true when any listed column holds a value, or ""
    ''' when columns is blank. For columns a and b the result is "(a IS NOT NULL OR b IS NOT NULL )
    ''' ".
    ''' </summary>
    Public Function AtLeastOneColumnIsNotNull(ByVal columns As String, Optional ByVal tableName As String = "") As String
        If Not String.IsNullOrWhiteSpace(columns) Then
            Dim retStr As String = "("
            For Each item As String In columns.SplitSelected
                If Not String.IsNullOrWhiteSpace(tableName) Then retStr = retStr & tableName & "."
                retStr = retStr & item & " IS NOT NULL OR "
            Next
            ' Dropping three characters removes "OR " and keeps the space before the closing
            ' parenthesis.
            retStr = retStr.Substring(0, retStr.Length - 3) & ") "
            Return retStr
        Else
            Return ""
        End If
    End Function


#End Region

#Region "Functions for reports"
    ''' <summary>
    ''' Returns the command without executing it, so the caller runs it and owns its disposal. Each
    ''' SELECT, JOIN and GROUP BY piece that depends on ShowByDiffParties is added in step with the
    ''' others, because every non-aggregated selected column must also appear in GROUP BY. The
    ''' #Lock# table-hint token is written into the text as it stands here.
    ''' </summary>
    Friend Function CreateRSForQWAvailability(ByVal dAsOfDate As Date, ByVal Department As String, ByVal EmplID As Integer, ByVal MaterialGroup As String, ByVal QWID As Integer, _
            Optional ByVal ShowByDiffParties As Boolean = False, Optional ByVal OnlyForTurnOver As Boolean = False, Optional ByVal ShowAlsoBadRows As Boolean = False) As SqlCommand
        Dim retCommand As New SqlCommand
        With retCommand
            .Connection = myBOS.Connection()
            .CommandTimeout = myBOS.ReportQueryTimeout

            ' Rows with fDBCR 0 count negative and all other rows count positive. A receipt of 10
            ' and an issue of 4 for the same group therefore net to a QTY of 6.
            .CommandText = " SELECT   H.fMTID, H.fFADEPARTMENT, E.fEMPLCODE, E.fCAPTION AS EMPLNAME,E.fEMPLID " & _
                    ", SUM(H.fQTY      * (CASE H.fDBCR WHEN 0 then -1 ELSE 1 END)) AS QTY " & _
                    ", SUM(H.fCOSTSUMM * (CASE H.fDBCR WHEN 0 then -1 ELSE 1 END)) AS COSTSUMM " & _
                    ", M.fMTCODE, M.fCAPTION, M.fUNIT, M.fGROUP, M.fDESCR, M.fEXPMETHOD "

            ' Party mode splits each balance by party and adds the party's income date, partner
            ' and source document. The partner and document joins are outer joins, so their fields
            ' fall back to '' or 0 through IsNull.
            If ShowByDiffParties Then .CommandText = .CommandText & _
                    ", H.fPARTYBASE, H.fPARTYROW , P.fDATE AS INDATE, P.fPARTID AS PARTID " & _
                    ", IsNull(D.fDOCNUM, '') AS fDOCNUM, IsNull(D.fDOCTYPE, 0) AS fDOCTYPE " & _
                    ", IsNull(PPART.fPARTCODE, '') AS PARTYPARTCODE , IsNull(PPART.fCAPTION, '') AS PARTYPARTCAPTION" & _
                    ", P.fCOST, P.fCOSTVAT, P.fVAT "

            .CommandText = .CommandText & _
                    " FROM QWHI AS H WITH(#Lock#) " & _
                        "   INNER JOIN MATERIALS AS M WITH(#Lock#) " & _
                        "           ON (H.fMTID = M.fMTID) " & _
                        "   INNER JOIN EMPLOYEES AS E WITH(#Lock#) " & _
                        "           ON (H.fEMPLID = E.fEMPLID) "
            If ShowByDiffParties Then .CommandText = .CommandText & _
                        "        INNER JOIN QWPARTIES AS P WITH(#Lock#) " & _
                        "                ON (H.fPARTYBASE = P.fPARTYBASE " & _
                        "               AND  H.fPARTYROW = P.fPARTYROW) " & _
                        "   LEFT OUTER JOIN PARTNERS AS PPART WITH(#Lock#) " & _
                        "                ON (P.fPARTID = PPART.fPARTID) " & _
                        "   LEFT OUTER JOIN DOCUMENTS AS D WITH(#Lock#) " & _
                        "                ON (H.fPARTYBASE = D.fISN) "
            ' The group table is joined only when the group filter below will be used, since a
            ' specific QWID takes precedence over MaterialGroup.
            If QWID <= 0 AndAlso Not String.IsNullOrWhiteSpace(MaterialGroup) Then .CommandText = .CommandText & _
                        "   INNER JOIN MATERGRP AS GR WITH(#Lock#) " & _
                        "           ON (GR.fCODE = M.fGROUP) "

            ' The balance is cumulative: every movement up to and including the as-of date is
            ' summed, with no start date.
            .CommandText = .CommandText & " WHERE H.fDATE <= @Date "
            .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = dAsOfDate
            If Not String.IsNullOrWhiteSpace(Department) Then
                .CommandText = .CommandText & " AND H.fFADEPARTMENT = @Department "
                .Parameters.Add("@Department", SqlDbType.NChar, 3).Value = Department
            End If
            If EmplID > 0 Then
                .CommandText = .CommandText & " AND H.fEMPLID = @EmplID "
                .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID
            End If
            If QWID > 0 Then
                .CommandText = .CommandText & " AND H.fMTID = @QWID "
                .Parameters.Add("@QWID", SqlDbType.Int).Value = QWID
            ElseIf Not String.IsNullOrWhiteSpace(MaterialGroup) Then

                ' An unknown group code raises ASException before any SQL runs. It does not
                ' silently return every material.
                Dim MaterialGroupRow As MTGroupRow = myBOS.Cache.MTGroup().GetMTGroupByCode(MaterialGroup, True)
                If MaterialGroupRow Is Nothing Then Throw New ASException(String.Format(Resources.Resources.MTGroupCodeNotExist, MaterialGroup.Trim))

                ' fCODE matches the group itself, and the path pattern matches its descendants. A
                ' group path "01!02" yields "01!02!%", which matches "01!02!05" but not "01!020".
                .CommandText = .CommandText & " AND (GR.fCODE = @MTGroup OR GR.fPATH LIKE @Path) "
                .Parameters.Add("@MTGroup", SqlDbType.NChar, 5).Value = MaterialGroup
                .Parameters.Add("@Path", SqlDbType.NVarChar, 50).Value = MaterialGroupRow.Path.Trim & "!%"
            End If
            .CommandText = .CommandText & "  GROUP BY H.fMTID, H.fFADEPARTMENT, E.fEMPLID, E.fEMPLCODE, E.fCAPTION "
            If ShowByDiffParties Then .CommandText = .CommandText & _
                        ", H.fPARTYBASE, H.fPARTYROW , P.fDATE, P.fPARTID, D.fDOCNUM, D.fDOCTYPE " & _
                        ", PPART.fPARTCODE, PPART.fCAPTION, P.fCOST, P.fCOSTVAT, P.fVAT "

            .CommandText = .CommandText & ", M.fMTCODE, M.fCAPTION, M.fUNIT, M.fGROUP, M.fDESCR, M.fEXPMETHOD "

            ' Unless turnover-only output is requested, groups whose net quantity is zero are
            ' dropped. ShowAlsoBadRows still keeps zero-quantity groups whose net cost is
            ' non-zero.
            If Not OnlyForTurnOver Then
                .CommandText = .CommandText & " HAVING (Sum(H.fQTY * (CASE H.fDBCR WHEN 0 then -1 else 1 END)) <> 0 "
                If ShowAlsoBadRows Then .CommandText = .CommandText & " OR Sum(H.fCOSTSUMM * (CASE H.fDBCR WHEN 0 then -1 ELSE 1 END)) <> 0 "
                .CommandText = .CommandText & ") "
            End If

            .CommandText = .CommandText & "  " & " ORDER BY M.fMTCODE, H.fFADEPARTMENT, E.fEMPLCODE, E.fCAPTION "
        End With
        Return retCommand
    End Function

    ''' <summary>
    ''' Asks MTAvailabilityDataProvider for balances of one material as of the given date. It
    ''' answers True as soon as any returned row has a positive quantity. No rows, or only zero or
    ''' negative quantities, give False.
    ''' </summary>
    Public Function IsMaterialAvailable(ByVal [Date] As Date, ByVal MTID As Integer) As Boolean

        Dim MTAvailabilityDataProvider As New Reports.MTAvailabilityDataProvider(myBOS)
        With MTAvailabilityDataProvider
            .AsOfDate = [Date]
            .MTID = MTID
        End With

        ' The provider is executed with Nothing as its argument, which the rest of this method
        ' does not rely on.
        Dim rs = MTAvailabilityDataProvider.Execute(Nothing)
        If rs.Count = 0 Then Return False

        For Each row In rs
            If row.Quantity > 0 Then Return True
        Next


        Return False
    End Function

    ''' <summary>
    ''' Unlike the availability query, quantities and sums are not signed here. fDBCR and fOP are
    ''' grouping columns instead, so debit and credit turnovers come back as separate rows within
    ''' the period. The result maps a composite key to every row sharing it, in ORDER BY order.
    ''' </summary>
    Public Function CreateRSForQWTurnOvers(ByVal dBeginDate As Date, ByVal dEndDate As Date, ByVal Department As String, _
            ByVal EmplID As Integer, ByVal MaterialGroup As String, ByVal QWID As Integer, ByVal ShowByDifferentParties As Boolean) As Dictionary(Of String, List(Of QWTurnOversRow))
        Dim Columns As String = ""

        ' Columns starts with a comma, so it can be appended directly after the fixed GROUP BY and
        ' ORDER BY lists. Both clauses then stay aligned with the party columns selected below.
        If ShowByDifferentParties Then Columns = Columns & _
                ", P.fPARTYBASE, P.fPARTYROW , P.fDATE, P.fPARTID, P.fCOST, P.fCOSTVAT, P.fVAT" & _
                ", D.fDOCNUM, D.fDOCTYPE "

        Using Command As New SqlCommand
            With Command
                .Connection = myBOS.Connection()
                .CommandTimeout = myBOS.ReportQueryTimeout

                .CommandText = " SELECT   QWHI.fMTID, M.fMTCODE " & _
                    ", QWHI.fFADEPARTMENT, QWHI.fEMPLID, QWHI.fDBCR, QWHI.fOP "
                If ShowByDifferentParties Then .CommandText = .CommandText & _
                    ", P.fPARTYBASE, P.fPARTYROW , P.fDATE, P.fPARTID, IsNull(D.fDOCNUM, '') AS fDOCNUM " & _
                    ", IsNull(D.fDOCTYPE, 0) AS fDOCTYPE, P.fCOST, P.fCOSTVAT, P.fVAT "

                .CommandText = .CommandText & _
                    ", SUM(QWHI.fQTY     ) AS QTY " & _
                    ", SUM(QWHI.fCOSTSUMM) AS COSTSUMM " & _
                     " FROM QWHI " & _
                    "   INNER JOIN MATERIALS AS M " & _
                    "           ON (QWHI.fMTID = M.fMTID) "
                If ShowByDifferentParties Then .CommandText = .CommandText & _
                    "        INNER JOIN QWPARTIES AS P " & _
                    "                ON (QWHI.fPARTYBASE = P.fPARTYBASE " & _
                    "               AND  QWHI.fPARTYROW = P.fPARTYROW) " & _
                    "   LEFT OUTER JOIN DOCUMENTS AS D " & _
                    "                ON (QWHI.fPARTYBASE = D.fISN) "
                If QWID <= 0 AndAlso Not String.IsNullOrWhiteSpace(MaterialGroup) Then .CommandText = .CommandText & _
                    "   INNER JOIN MATERGRP AS GR " & _
                    "           ON (GR.fCODE = M.fGROUP) "

                ' BETWEEN includes both ends, so movements dated exactly on dBeginDate or dEndDate
                ' are counted.
                .CommandText = .CommandText & " WHERE QWHI.fDATE BETWEEN @DateBegin AND @DateEnd "
                .Parameters.Add("@DateBegin", SqlDbType.SmallDateTime).Value = dBeginDate
                .Parameters.Add("@DateEnd", SqlDbType.SmallDateTime).Value = dEndDate
                If QWID > 0 Then
                    .CommandText = .CommandText & " AND QWHI.fMTID = @MTID "
                    .Parameters.Add("@MTID", SqlDbType.Int).Value = QWID
                ElseIf Not String.IsNullOrWhiteSpace(MaterialGroup) Then
                    ' Same group resolution as in the availability query: an unknown code raises
                    ' ASException, and the path pattern pulls in descendant groups.
                    Dim MaterialGroupRow As MTGroupRow = myBOS.Cache.MTGroup().GetMTGroupByCode(MaterialGroup, True)
                    If MaterialGroupRow Is Nothing Then Throw New ASException(String.Format(Resources.Resources.MTGroupCodeNotExist, MaterialGroup.Trim))

                    .CommandText = .CommandText & " AND (GR.fCODE = @MTGroup OR GR.fPATH LIKE @Path) "
                    .Parameters.Add("@MTGroup", SqlDbType.NChar, 5).Value = MaterialGroup
                    .Parameters.Add("@Path", SqlDbType.NVarChar, 50).Value = MaterialGroupRow.Path.Trim & "!%"
                End If
                If Not String.IsNullOrWhiteSpace(Department) Then
                    .CommandText = .CommandText & " AND QWHI.fFADEPARTMENT = @Department "
                    .Parameters.Add("@Department", SqlDbType.NChar, 3).Value = Department
                End If
                If EmplID > 0 Then
                    .CommandText = .CommandText & " AND QWHI.fEMPLID = @EmplID "
                    .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID
                End If

                .CommandText = .CommandText & " GROUP BY   QWHI.fMTID, M.fMTCODE " & _
                    ", QWHI.fFADEPARTMENT, QWHI.fEMPLID, QWHI.fDBCR, QWHI.fOP " & Columns
                .CommandText = .CommandText & " ORDER BY   M.fMTCODE, QWHI.fFADEPARTMENT,QWHI.fEMPLID " & Columns


                ' Column ordinals are looked up once, before the loop, so each row reads its
                ' fields by position. The party ordinals are assigned only in party mode and are
                ' read only under the same condition.
                Using DataReader As SqlDataReader = .ExecuteReader
                    With DataReader
                        Dim fMTID                        As Integer = .GetOrdinal("fMTID")                 ' PK
                        Dim fFADEPARTMENT                As Integer = .GetOrdinal("fFADEPARTMENT")         ' PK
                        Dim fEMPLID                      As Integer = .GetOrdinal("fEMPLID")               ' PK
                        Dim fDBCR                        As Integer = .GetOrdinal("fDBCR")                 ' PK
                        Dim fOP                          As Integer = .GetOrdinal("fOP")                   ' PK

                        Dim fQTY                         As Integer = .GetOrdinal("QTY")
                        Dim fCOSTSUMM                    As Integer = .GetOrdinal("COSTSUMM")

                        Dim fDATE                        As Integer
                        Dim fPARTID                      As Integer
                        Dim fDOCNUM                      As Integer
                        Dim fDOCTYPE                     As Integer
                        Dim fPARTYBASE                   As Integer
                        Dim fPARTYROW                    As Integer
                        Dim fCOST                        As Integer
                        Dim fCOSTVAT                     As Integer
                        Dim fVAT                         As Integer
                        If ShowByDifferentParties Then 'Если разбивка по партиям
                            fDATE                        = .GetOrdinal("fDATE")            ' PK
                            fPARTID                      = .GetOrdinal("fPARTID")          ' PK
                            fDOCNUM                      = .GetOrdinal("fDOCNUM")          ' NONPK
                            fDOCTYPE                     = .GetOrdinal("fDOCTYPE")         ' NONPK
                            fPARTYBASE                   = .GetOrdinal("fPARTYBASE")       ' NONPK Опция показывать партии
                            fPARTYROW                    = .GetOrdinal("fPARTYROW")        ' NONPK Опция показывать партии
                            fCOST                        = .GetOrdinal("fCOST")            ' NONPK Опция показывать партии
                            fCOSTVAT                     = .GetOrdinal("fCOSTVAT")         ' NONPK Опция показывать партии
                            fVAT                         = .GetOrdinal("fVAT")             ' NONPK Опция показывать партии
                        End If

                        Dim retTable As New Dictionary(Of String, List(Of QWTurnOversRow))
                        Dim rowsList As List(Of QWTurnOversRow) = Nothing
                        Dim key As String = ""
                        Dim resRow As QWTurnOversRow
                        While .Read
                            resRow = New QWTurnOversRow
                            With resRow
                                .QWID = DataReader.GetInt32(fMTID)
                                .Department = DataReader.GetString(fFADEPARTMENT)
                                .EmployeeID = DataReader.GetInt32(fEMPLID)
                                ' fDBCR is read as a Boolean, so the column must be a bit; a
                                ' numeric type would make GetBoolean throw.
                                .DbCr = DataReader.GetBoolean(fDBCR)
                                .Op = DataReader.GetString(fOP)
                                If ShowByDifferentParties Then
                                    .IncomeDate = DataReader.GetDateTime(fDATE)
                                    .PartyPartID = DataReader.GetInt32(fPARTID)
                                    .DocNum = DataReader.GetString(fDOCNUM)
                                    Dim docTypeLetter As Byte = DataReader.GetByte(fDOCTYPE)
                                    ' A document type of 0 comes from the IsNull default for rows
                                    ' with no matching document and maps to an empty string. Any
                                    ' other value is passed to modDocs.DecodeDocType.
                                    .DocType = If(docTypeLetter = 0, "", modDocs.DecodeDocType(docTypeLetter, False))
                                    .PartyBase = DataReader.GetGuid(fPARTYBASE)
                                    .PartyRow = DataReader.GetInt32(fPARTYROW)
                                    .PartyCost = DataReader.GetDecimal(fCOST)
                                    .PartyCostVAT = DataReader.GetDecimal(fCOSTVAT)
                                    .PartyVAT = DataReader.GetBoolean(fVAT)
                                End If
                                ' The key leaves out DbCr and Op, so debit, credit and each
                                ' operation code for the same material, department, employee and
                                ' party land in one list. For QWID 15, Department "D1 " and
                                ' employee 7, the key begins "15!D1!7!". Outside party mode,
                                ' PartyBase and PartyRow are never assigned, so they add the same
                                ' trailing segments to every key.
                                key = CStr(.QWID).Trim & "!" & .Department.Trim & "!" & CStr(.EmployeeID).Trim & "!" & .PartyBase.ToString & "!" & .PartyRow & "!"
                                .TurnOverQuantity = DataReader.GetDecimal(fQTY)
                                .TurnOverSum = DataReader.GetDecimal(fCOSTSUMM)
                            End With
                            ' TryGetValue fills rowsList when the key exists, so the row joins the
                            ' existing list. Otherwise a new list is created and registered under
                            ' the key.
                            If retTable.TryGetValue(key, rowsList) Then
                                rowsList.Add(resRow)
                            Else
                                rowsList = New List(Of QWTurnOversRow)
                                rowsList.Add(resRow)
                                retTable.Add(key, rowsList)
                            End If

                        End While
                        ' Returning from inside the Using blocks still disposes both the reader
                        ' and the command.
                        Return retTable
                    End With
                End Using

            End With
        End Using

    End Function

#End Region

End Class
