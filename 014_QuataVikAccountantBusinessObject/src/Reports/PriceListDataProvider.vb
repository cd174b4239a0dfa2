' Builds the SQL query for a price list report: for each material it returns, per requested price
' type, the latest price and the date of that price on or before the report date. Optional filters
' limit it to materials in stock, to one material, or to material groups. The constructor
' refreshes the materials cache and loads price type captions. MakeSQLCommand assembles the
' command text and parameters from the public properties, so they must be set before it runs.
' BeforeFillRows then records column positions from the resulting reader, whose rows are of type
' PriceListRow.
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports QuataVik.Core
Imports QuataVik.Core.DirectoriesInner

Namespace Reports
    Public Class PriceListDataProvider
        Inherits DataProviderBase(Of PriceListRow, BusinessObjectsServer)

        ''' <summary>
        ''' Cut-off date: only prices and stock movements dated on or before it are considered.
        ''' </summary>
        Public Property [Date] As Date
        Public Property Group As String = ""
        ''' <summary>
        ''' -1 means no single-material filter; any other value restricts the query to that fMTID.
        ''' </summary>
        Public Property MTID As Integer = -1
        ''' <summary>
        ''' When True, only materials whose signed quantity total up to Date is positive are
        ''' included.
        ''' </summary>
        Public Property ShowAvailables As Boolean
        ''' <summary>
        ''' Price type codes turned into the pivot column list, from which the PT_ and PD_ aliased
        ''' columns are built.
        ''' </summary>
        Public Property PriceListTypes As String = ""
        ''' <summary>
        ''' When blank or whitespace, BOS.NCC is sent as the currency parameter instead.
        ''' </summary>
        Public Property CurrCode As String = ""

        ''' <summary>
        ''' Price type code to caption, filled once in the constructor.
        ''' </summary>
        Dim PriceTypeCaptionByCode As Dictionary(Of String, String)

        Public Sub New(BOS As BusinessObjectsServer)
            MyBase.New(BOS)

            BOS.Cache.Materials().ReloadIfNecessary()

            ' ToDictionary throws if two price types share a code.
            PriceTypeCaptionByCode = BOS.Data.GetPriceListTypesDataProviderInnerDir(False).Execute(Nothing).ToDictionary(Function(priceType) priceType.Code, Function(priceType) priceType.Caption)
            Schema = New MetaData.ExtendableRowSchema(GetType(PriceListRow))
        End Sub

        ''' <summary>
        ''' Column positions looked up by name in BeforeFillRows, so rows can then be read by index.
        ''' </summary>
        Dim fMTCodeOrdinal As Integer
        Dim fMTIDOrdinal As Integer
        Dim fCaptionOrdinal As Integer
        Dim fUnitOrdinal As Integer
        Dim fImageLenOrdinal As Integer
        Dim fGroupOrdinal As Integer
        Dim fDescrOrdinal As Integer
        Dim fGroupCaptionOrdinal As Integer

        Protected Overrides Function MakeSQLCommand() As SqlClient.SqlCommand

            Dim PriceTypeCodesPivotColumns As String = BOS.CS.ConvertValuesToPivotColumns(PriceListTypes)

            Dim SQLCommand As New SqlClient.SqlCommand

                With SQLCommand

                    .Connection = BOS.Connection

                    ' For each material and price type, finds the greatest fDATE not after @Date
                    ' and joins back to get the price at that date. Type 3 rows count only in the
                    ' requested currency, and the condition appears both in the inner query and in
                    ' the join so that rows in other currencies on the same date are not picked
                    ' up.
                    .CommandText =
                        " WITH RECENTPRICES " & vbCrLf &
                        " AS (  SELECT P.fMTID, P.fTYPE, P.fDATE, P.fPRICE " & vbCrLf &
                        " FROM MTPRICELIST AS P " & vbCrLf &
                        "    	INNER JOIN " & vbCrLf &
                        "    (SELECT fMTID, fTYPE, MAX(fDATE) AS MAXDATE " & vbCrLf &
                        "     FROM MTPRICELIST " & vbCrLf &
                        "     WHERE fDATE <= @Date " & vbCrLf &
                        "           AND (fTYPE <> 3" & vbCrLf &
                        "                OR fCUR = @CurrCode) " & vbCrLf &
                        "     GROUP BY fMTID, fTYPE) AS P_Inner " & vbCrLf &
                        "        ON P.fMTID = P_Inner.fMTID AND P.fTYPE = P_Inner.fTYPE  " & vbCrLf &
                        " 	        AND P.fDATE = P_Inner.MAXDATE " & vbCrLf &
                        "           AND (P.fTYPE <> 3 OR P.fCUR = @CurrCode) " & vbCrLf &
                        " ) "

                    .Parameters.Add("@CurrCode", SqlDbType.NChar, 3).Value = If(String.IsNullOrWhiteSpace(CurrCode), BOS.NCC, CurrCode)

                    ' Image bytes are selected along with their length, cast to int, so a row can
                    ' tell whether an image exists.
                    .CommandText +=
                        " SELECT M.fMTCODE, M.fCAPTION " & vbCrLf &
                        ", MGRP.fCAPTION as fGROUPCAPTION, M.fMTID, fUNIT " & vbCrLf &
                        ", M.fGROUP, M.fDESCR, M.fIMAGE, cast(DATALENGTH(fIMAGE) as int) as fIMAGELEN " & vbCrLf &
                        ", " + BOS.CS.GivingAliasToColumnsByAddingPrefix(PriceTypeCodesPivotColumns, "PT_", "P_Prices") & vbCrLf &
                        ", " + BOS.CS.GivingAliasToColumnsByAddingPrefix(PriceTypeCodesPivotColumns, "PD_", "P_Dates") & vbCrLf &
                        " FROM MATERIALS AS M " & vbCrLf &
                        "    LEFT JOIN MATERGRP AS MGRP on M.fGROUP = MGRP.fCODE " & vbCrLf

                    ' Movements with fDBCR 0 subtract and all others add; for example, 10 in and 4
                    ' out gives 6, which keeps the material.
                    If ShowAvailables Then
                        .CommandText +=
                            " INNER JOIN " & vbCrLf &
                            "   ( SELECT fMTID " & vbCrLf &
                            "    FROM MTHI " & vbCrLf &
                            "     WHERE fDATE <= @Date " & vbCrLf &
                            "    GROUP BY fMTID " & vbCrLf &
                            "    HAVING SUM(fQTY * (CASE fDBCR WHEN 0 THEN -1 ELSE 1 END)) > 0 " & vbCrLf &
                            "   ) AS MT_Avail " & vbCrLf &
                            "    ON M.fMTID = MT_Avail.fMTID " & vbCrLf
                    End If

                    ' Pivots the recent prices and their dates into one column per price type.
                    ' Both joins are inner, so a material must have a recent price row to appear,
                    ' and the last condition additionally requires at least one non-null pivoted
                    ' price.
                    .CommandText +=
                        " INNER JOIN " & vbCrLf &
                        "    ( SELECT fMTID, fTYPE, fPRICE " & vbCrLf &
                        "      FROM RECENTPRICES ) AS RP_ForPrices " & vbCrLf &
                        "    PIVOT ( " & vbCrLf &
                        "            MAX(fPRICE) " & vbCrLf &
                        "            FOR fTYPE IN (" & PriceTypeCodesPivotColumns & ") " & vbCrLf &
                        "          ) AS P_Prices " & vbCrLf &
                        "            ON M.fMTID = P_Prices.fMTID " &
                        "    INNER JOIN " & vbCrLf &
                        "    ( SELECT fMTID, fTYPE, fDATE " & vbCrLf &
                        "      FROM RECENTPRICES ) AS RP_ForDates " & vbCrLf &
                        "    PIVOT ( " & vbCrLf &
                        "            MAX(fDATE) " & vbCrLf &
                        "            FOR fTYPE IN (" & PriceTypeCodesPivotColumns & ") " & vbCrLf &
                        "          ) AS P_Dates " & vbCrLf &
                        "          ON M.fMTID = P_Dates.fMTID " & vbCrLf &
                        "            AND " & BOS.CS.AtLeastOneColumnIsNotNull(PriceTypeCodesPivotColumns, "P_Prices") & vbCrLf

                    .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = [Date]
                    ' The query so far ends inside the ON clause of an inner join, so the appended
                    ' AND conditions act as row filters.
                    If MTID <> -1 Then
                        .CommandText +=
                            " AND M.fMTID = @MTID "
                        .Parameters.Add("@MTID", SqlDbType.Int).Value = MTID
                    End If

                    If Not String.IsNullOrWhiteSpace(Group) Then
                        .CommandText += " AND ("
                        Dim groupIndex As Integer = 0
                        ' Each group matches itself by code and all descendants by path prefix; a
                        ' group with path "A!B" also matches "A!B!C". An unknown code raises an
                        ' error.
                        For Each selectedGroup In Group.SplitSelected
                            Dim mtGroupRow = BOS.Cache.MTGroup().GetMTGroupByCode(selectedGroup, True)
                            If mtGroupRow Is Nothing Then
                                Throw New ASException(String.Format(Resources.Resources.NotInMTGroupDirectory, selectedGroup.Trim()))
                            End If
                            .CommandText += String.Format("MGRP.fCODE = @GroupCode{0} OR MGRP.fPATH LIKE @GroupPath{0} OR ", groupIndex)
                            .Parameters.Add("@GroupCode" & groupIndex, SqlDbType.NVarChar).Value = selectedGroup
                            .Parameters.Add("@GroupPath" & groupIndex, SqlDbType.NVarChar).Value = mtGroupRow.Path.Trim() & "!%"
                            groupIndex += 1
                        Next
                        ' Drops the trailing " OR " (4 characters) left by the last iteration and
                        ' closes the parenthesis.
                        .CommandText = .CommandText.Substring(0, .CommandText.Length - 4) & " ) "
                    End If

                    .CommandText +=
                        " ORDER BY M.fMTCODE "
                End With

            Return SQLCommand
        End Function

        ''' <summary>
        ''' Looks up by name each fixed column the query selects; GetOrdinal throws if any of them
        ''' is missing from the result.
        ''' </summary>
        Protected Overrides Sub BeforeFillRows(reader As SqlClient.SqlDataReader)
            With reader
                fMTIDOrdinal = .GetOrdinal("fMTID")
                fMTCodeOrdinal = .GetOrdinal("fMTCODE")
                fCaptionOrdinal = .GetOrdinal("fCAPTION")
                fUnitOrdinal = .GetOrdinal("fUNIT")
                fGroupOrdinal = .GetOrdinal("fGROUP")
                fDescrOrdinal = .GetOrdinal("fDESCR")
                fImageLenOrdinal = .GetOrdinal("fIMAGELEN")
                fGroupCaptionOrdinal = .GetOrdinal("fGROUPCAPTION")
            End With
        End Sub


    End Class

End Namespace
