' Reads material directory data and stock figures from SQL Server: a filtered list of recently
' changed materials, material codes under groups, signed one-day turnovers, material remainders
' and period turnovers. Every query runs on myBOS.Connection, and most take their timeout from
' myBOS.ReportQueryTimeout. The public remainder and turnover functions are thin wrappers around
' inner subs. Those subs reset their ByRef outputs to zero and then add up the values of every
' returned row, so a caller gets zero when nothing matches. Material groups are looked up through
' myBOS.Cache.MTGroup, and a group's path is used as a LIKE prefix to take in groups whose path
' begins with it.
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports System.Text
Imports System.IO
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Accountant.BusinessObjects.Common.CommonConst

Partial Public Class CommonServices
    Inherits QuataVik.Core.CommonServicesBase

#Region " Fields "

#End Region '/ Fields


#Region "Public Functions & Subs"

    ''' <summary>
    ''' Returns Materials included in  Material Group
    ''' </summary>
    ''' <param name="Group"></param>
    ''' <param name="LikeName"></param>
    ''' <param name="LastModified"></param>
    ''' <param name="Minutes">Minutes before Now</param>
    ''' <returns>List of Materials</returns>
    ''' <remarks></remarks>
    Public Function GetMaterialListByModifiedDay(ByVal Group As String,
                                             ByVal LikeName As String,
                                             ByVal LastModified As Date,
                                             ByVal Minutes As Int16) _
                                             As List(Of Directories.MaterialsRow)

        ' Result list; each reader row becomes one new MaterialsRow added here, so an empty result
        ' gives an empty list rather than Nothing.
        Dim myMTList As New List(Of Directories.MaterialsRow)
        Dim myMTRow As New Directories.MaterialsRow(Nothing)
        ' Column ordinals are resolved once by name after the reader opens and then reused for
        ' every row.
        Dim COLFullCaption, COLCaption, COLMTCode, COLGroup, COLUnit,
        COLDescr, COLExpMethod, COLMaxQty, COLMinQty,
        COLVAT, COLCoeff, COLACC, COLBarCode,
        COLExternalCode, COLChangeDate, COLID, COLImageLen As Integer


        ' No CommandTimeout is set on this command, so the provider default applies rather than
        ' the ReportQueryTimeout used by the other queries.
        Dim AdvCommand As New SqlClient.SqlCommand()
        AdvCommand.Connection = myBOS.Connection

        ' MAXLOG gives the latest DIRSLOG date per item for the material log id, which is embedded
        ' as a number. The main select adds that date as fCHANGEDATE and the image byte length as
        ' fIMAGELEN, so the image itself is not transferred.
        AdvCommand.CommandText =
        " WITH MAXLOG AS " &
           "   (  " &
           "   SELECT MAX(fDATE) AS fMAXDATE, fITEMID " &
           "   FROM DIRSLOG " &
           "   WHERE fID = " & CByte(DirectoriesLogID.Material) &
           "  GROUP BY fITEMID  " &
           "   )" &
        " SELECT DISTINCT   M.* , MAXLOG.fMAXDATE AS fCHANGEDATE, cast(DATALENGTH(M.fIMAGE) AS int)  as fIMAGELEN  " &
        "  FROM MATERIALS AS M "
        ' The group join must come before the WHERE clause. The matching AND filter on GR is
        ' appended later under the same condition, so either both are present or neither is.
        If Not String.IsNullOrWhiteSpace(Group) Then
            AdvCommand.CommandText += "  JOIN MATERGRP  AS GR ON GR.fCODE = M.fGROUP "
        End If
        ' The left join keeps materials without log rows, but the WHERE filter below compares
        ' fMAXDATE, and a NULL comparison is not true, so materials with no log entry are not
        ' returned.
        AdvCommand.CommandText += "  LEFT OUTER JOIN MAXLOG         " &
        "         ON (M.fMTID = MAXLOG.fITEMID) "

        ' Minutes = 0 selects the absolute cut-off LastModified; any other value makes the cut-off
        ' relative to the database server's clock.
        If Minutes = 0 Then
            AdvCommand.CommandText += " WHERE MAXLOG.fMAXDATE >= @LastModified "
            AdvCommand.Parameters.Add("@LastModified", SqlDbType.DateTime).Value = LastModified

        Else
            ' Minutes is negated so DATEADD goes back in time: Minutes = 30 sends -30, and only
            ' materials whose latest log date falls within the last 30 minutes of GETDATE() pass.
            AdvCommand.CommandText += " WHERE MAXLOG.fMAXDATE >= " &
            "DATEADD(MINUTE, @Minutes, GETDATE()) "

            AdvCommand.Parameters.Add("@Minutes", SqlDbType.SmallInt).Value = CShort(-Minutes)
        End If

        ' Every later clause starts with AND, which relies on a WHERE clause always having been
        ' emitted above.
        If Not String.IsNullOrWhiteSpace(Group) Then
            Dim myDirMTGrps As Directories.MTGroupRow =
            myBOS.Cache.MTGroup.GetMTGroupByCode(Group, True)

            ' An unknown group code stops the method with an ASException whose message carries the
            ' trimmed code, instead of returning an empty list.
            If myDirMTGrps Is Nothing Then
                Throw New QuataVik.Core.ASException(
                String.Format(Resources.Resources.MTGroupCodeNotExist,
                 Group.Trim))
            End If

            ' Matches the group itself or any group whose path starts with its path plus '!'. For
            ' a path 01!02 the pattern is 01!02!%, which matches 01!02!07 but not 01!020.
            AdvCommand.CommandText += " AND (GR.fCODE = @MTGroup OR GR.fPATH LIKE @Path) "

            AdvCommand.Parameters.Add("@MTGroup", SqlDbType.NChar, 5).Value = Group
            AdvCommand.Parameters.Add("@Path", SqlDbType.NVarChar, 50).Value =
            myDirMTGrps.Path.Trim & "!%"
        End If

        ' Case-insensitive contains match: the text is upper-cased and wrapped in %, so 'bolt'
        ' becomes %BOLT% and is tested against both upper-cased captions.
        If Not String.IsNullOrWhiteSpace(LikeName) Then
            AdvCommand.CommandText +=
            " AND (UPPER(M.fCAPTION) LIKE @Name  " &
            " OR  UPPER(M.fFULLCAPTION) LIKE @Name) "

            AdvCommand.Parameters.AddWithValue("@Name",
            $"%{ LikeName.ToUpper}%")
        End If

        AdvCommand.CommandText +=
        " ORDER BY M.fMTCODE "

        ' The reader is disposed by Using. The column names looked up below must exist in the
        ' SELECT, or GetOrdinal throws before any row is read.
        Using myReader As SqlClient.SqlDataReader = AdvCommand.ExecuteReader()
            With myReader

                COLID = .GetOrdinal("fMTID")
                COLMTCode = .GetOrdinal("fMTCODE")
                COLCaption = .GetOrdinal("fCAPTION")
                COLFullCaption = .GetOrdinal("fFULLCAPTION")
                COLGroup = .GetOrdinal("fGROUP")
                COLUnit = .GetOrdinal("fUNIT")
                COLDescr = .GetOrdinal("fDESCR")
                COLExpMethod = .GetOrdinal("fEXPMETHOD")
                COLMaxQty = .GetOrdinal("fMAXQTY")
                COLMinQty = .GetOrdinal("fMINQTY")
                COLVAT = .GetOrdinal("fVAT")
                COLCoeff = .GetOrdinal("fCOEFF")
                COLACC = .GetOrdinal("fACC")
                COLBarCode = .GetOrdinal("fBARCODE")
                COLExternalCode = .GetOrdinal("fEXTERNALCODE")
                COLChangeDate = .GetOrdinal("fCHANGEDATE")
                COLImageLen = .GetOrdinal("fIMAGELEN")

                Do While .Read

                    myMTRow = New Directories.MaterialsRow(Nothing)

                    With myMTRow

                        ' GetString, GetDecimal and GetBoolean throw on a NULL value, so these
                        ' columns are read as non-NULL; only fIMAGELEN and fCHANGEDATE are checked
                        ' with IsDBNull.
                        .MTID = myReader.GetInt32(COLID)
                        .MTCode = myReader.GetString(COLMTCode)
                        .Caption = myReader.GetString(COLCaption)
                        .FullCaption = myReader.GetString(COLFullCaption)
                        .Group = myReader.GetString(COLGroup)
                        .Unit = myReader.GetString(COLUnit)
                        ' DATALENGTH of a NULL image is NULL, so IsDBNull is tested first; an
                        ' empty image of length 0 also counts as no image.
                        If Not myReader.IsDBNull(COLImageLen) _
                           AndAlso myReader.GetInt32(COLImageLen) > 0 Then

                            .ImageExists = True
                        Else
                            .ImageExists = False
                        End If

                        .Description = myReader.GetString(COLDescr)
                        .ExpenseMethod = myReader.GetString(COLExpMethod)
                        .BarCode = myReader.GetString(COLBarCode)
                        .ExternalCode = myReader.GetString(COLExternalCode)
                        .MaxQty = myReader.GetDecimal(COLMaxQty)
                        .MinQty = myReader.GetDecimal(COLMinQty)
                        .Coeff = myReader.GetDecimal(COLCoeff)
                        .VAT = myReader.GetBoolean(COLVAT)
                        'Do not use entry date if row addded before changing is ON
                        If Not myReader.IsDBNull(COLChangeDate) Then
                            .ChangeDate = myReader.GetDateTime(COLChangeDate)
                        End If

                    End With

                    myMTList.Add(myMTRow)

                Loop
            End With
        End Using

        Return myMTList

    End Function

    ''' <summary>
    ''' Returns Turn Sum for date of synthetic Account
    ''' </summary>
    ''' <param name="dAsOfDate"></param>
    ''' <param name="SyntheticAcc"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAccTurnForDate(ByVal dAsOfDate As Date,
    ByVal SyntheticAcc As String) As Decimal

        ' Stays 0 when the day has no entries, because SUM over no rows is NULL and is skipped
        ' below.
        Dim dTurnSumm As Decimal = 0.0

        Using SelectCommand As New SqlClient.SqlCommand

            With SelectCommand
                .Connection = myBOS.Connection
                .CommandTimeout = myBOS.ReportQueryTimeout
                ' Signed sum for one date and account: rows with fDBCR 0 subtract and all others
                ' add, so 100 with fDBCR 1 and 30 with fDBCR 0 give 70.
                .CommandText = " SELECT SUM(fSUMM *(CASE fDBCR WHEN 0 then -1 ELSE 1 END)) AS Summ " &
                " FROM ENTRIES " &
                " WHERE fDATE = @Date And fACC = @Acc "
                ' The date is compared with equality, so an entry counts only if its stored fDATE
                ' equals this value exactly.
                .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = dAsOfDate
                .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = SyntheticAcc

                Using myReader As SqlClient.SqlDataReader = .ExecuteReader
                    With myReader
                        ' An aggregate without GROUP BY returns a single row, so at most one value
                        ' is read.
                        If .Read Then
                            If Not .IsDBNull(.GetOrdinal("Summ")) Then
                                dTurnSumm =
                                .GetDecimal(.GetOrdinal("Summ"))
                            End If
                        End If
                    End With
                End Using
            End With

        End Using

        Return dTurnSumm.RoundAs(2)

    End Function

    ''' <summary>
    ''' Returns COGS Turn for Date of synthetic Account
    ''' </summary>
    ''' <param name="dAsOfDate"></param>
    ''' <param name="SyntheticAcc"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetMTTurnForDate(ByVal dAsOfDate As Date,
    ByVal SyntheticAcc As String) As Decimal

        Dim dTurnSumm As Decimal = 0.0

        Using SelectCommand As New SqlClient.SqlCommand

            With SelectCommand
                .Connection = myBOS.Connection
                .CommandTimeout = myBOS.ReportQueryTimeout
                ' Same signed one-day sum as GetAccTurnForDate, but taken from MTHI cost amounts
                ' fCOSTSUMM instead of ENTRIES fSUMM; no rows give 0.
                .CommandText = " SELECT SUM(fCOSTSUMM * (CASE fDBCR WHEN 0 then -1 ELSE 1 END)) AS Summ " &
                " FROM MTHI " &
                " WHERE fDATE = @Date And fACC = @Acc "
                .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = dAsOfDate
                .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = SyntheticAcc

                Using myReader As SqlClient.SqlDataReader = .ExecuteReader
                    With myReader
                        If .Read Then
                            If Not .IsDBNull(.GetOrdinal("Summ")) Then
                                dTurnSumm =
                                .GetDecimal(.GetOrdinal("Summ"))
                            End If
                        End If
                    End With
                End Using
            End With

        End Using

        Return dTurnSumm.RoundAs(2)

    End Function

    ''' <summary>
    ''' Returns MTCodes of Materials included in  Material Groups
    ''' </summary>
    ''' <param name="MTGroups"></param>
    ''' <param name="Delimiter"></param>
    ''' <returns>List of MTCodes</returns>
    ''' <remarks></remarks>
    Public Function GetMTCodeByGroups(ByVal MTGroups As String, ByVal Delimiter As String) As List(Of String)

        ' fMTCODE is the only selected column, so it is read by position 0.
        Const COLCODE As Integer = 0

        Dim myMTCodeList As New List(Of String)
        Dim myMTGrp As Directories.MTGroupRow = Nothing
        Using SelectCommand As New SqlClient.SqlCommand

            With SelectCommand

                .Connection = myBOS.Connection
                .CommandTimeout = myBOS.ReportQueryTimeout
                .CommandText = "SELECT fMTCODE" &
                " FROM MATERIALS AS M INNER JOIN MATERGRP AS GR " &
                " ON (M.fGROUP = GR.fCODE) " &
                "WHERE GR.fCODE = @MTGroup Or GR.fPATH Like @Path "

                ' The parameters are created once without values and refilled for each group, so
                ' the same command runs once per group.
                .Parameters.Add("@MTGroup", SqlDbType.NChar, 5)
                .Parameters.Add("@Path", SqlDbType.NVarChar, 50)

                ' Only the whole string is trimmed; the pieces between delimiters are passed as
                ' they are, so 'A; B' split on ';' looks up ' B' with its leading space.
                For Each sGroup As String In Split(MTGroups.Trim, Delimiter)

                    myMTGrp = myBOS.Cache.MTGroup.GetMTGroupByCode(sGroup, True)

                    ' Group codes not found in the cache are skipped silently, unlike
                    ' GetMaterialListByModifiedDay, which throws.
                    If myMTGrp IsNot Nothing Then

                        .Parameters("@MTGroup").Value = sGroup
                        .Parameters("@Path").Value = myMTGrp.Path.Trim & "!%"

                        ' Codes are appended without removing duplicates, so listing a group
                        ' together with one of its subgroups returns the subgroup's codes twice.
                        Using myReader As SqlClient.SqlDataReader = .ExecuteReader()

                            With myReader
                                Do While .Read

                                    myMTCodeList.Add(.GetString(COLCODE))

                                Loop
                            End With
                        End Using

                    End If

                Next

            End With

        End Using

        Return myMTCodeList

    End Function

    ''' <summary>
    ''' Returns MT Sum Remainder selected by MTID and Date
    ''' </summary>
    ''' <param name="SummaType"></param>
    ''' <param name="MTID"></param>
    ''' <param name="dRemDate"></param>
    ''' <returns>Sum Remainder</returns>
    ''' <remarks></remarks>
    Public Function GetMTRemSumByStorage(ByVal SummaType As SummaTypes,
                                         ByVal dRemDate As Date,
                                         ByVal MTID As Integer,
                                         ByVal Storage As String) As Decimal

        Dim RemSum As Decimal = 0.0

        ' Storage is passed before MTID here, the reverse of this function's own parameter order;
        ' a blank Storage yields 0.
        GetMTRemByStorageInner(SummaType, Storage, MTID, dRemDate, RemSum)

        Return RemSum

    End Function

    ''' <summary>
    ''' Returns MT Sum Remainder selected by MTID and Date
    ''' </summary>
    ''' <param name="SummaType"></param>
    ''' <param name="MTID"></param>
    ''' <param name="dRemDate"></param>
    ''' <returns>Sum Remainder</returns>
    ''' <remarks></remarks>
    Public Function GetMTRemSum(ByVal SummaType As SummaTypes,
                                ByVal dRemDate As Date,
                                ByVal MTID As Integer) As Decimal

        Dim RemSum As Decimal = 0.0

        ' Only the sum output is kept; the quantity is computed by the inner sub but discarded.
        GetMTRemInner(SummaType, MTID, dRemDate, RemSum)

        Return RemSum

    End Function

    ''' <summary>
    ''' Returns Material's quantity remainder for selected Date
    ''' </summary>
    ''' <param name="dRemDate">Date of quantity remainder</param>
    ''' <param name="MTID">ID of the material</param>
    ''' <returns>Quantity in Materials's base measurement unit</returns>
    ''' <remarks></remarks>
    Public Function GetMTRemQty(ByVal dRemDate As Date,
                                ByVal MTID As Integer) As Decimal

        Dim dRemQty As Decimal = 0.0

        ' SummaTypes.Unknown makes the inner sub skip the sum column, and Nothing fills the RemSum
        ' slot, so only the quantity comes back.
        GetMTRemInner(SummaTypes.Unknown, MTID, dRemDate, Nothing, dRemQty)

        Return dRemQty

    End Function

#End Region '/ Public Functions & Subs


#Region "Public Factory Functions"

    ''' <summary>
    ''' Returns Material's quantity remainder for selected Date and Storage
    ''' </summary>
    ''' <param name="dRemDate">Date of quantity remainder</param>
    ''' <param name="MTID">ID of the material</param>
    ''' <returns>Quantity in Materials's base measurement unit</returns>
    ''' <remarks></remarks>
    Public Function GetMTRemQtyByStorage(ByVal dRemDate As Date,
                                         ByVal MTID As Integer,
                                         ByVal Storage As String) As Decimal
        Dim dRemQty As Decimal = 0.0

        ' Same as GetMTRemQty but filtered by storage; a blank Storage returns 0 without querying.
        GetMTRemByStorageInner(SummaTypes.Unknown, Storage, MTID, dRemDate, Nothing, dRemQty)

        Return dRemQty

    End Function

#Region "Private Functions & Subs"

    ''' <summary>
    ''' Fills RemSum and RemQty from the procedure asp_getMTRemForDateByStorage for one material,
    ''' storage and date. Both outputs are optional ByRef, so a caller can ask for only the one it
    ''' needs.
    ''' </summary>
    Private Sub GetMTRemByStorageInner(ByVal SummaType As SummaTypes,
                                       ByVal Storage As String,
                                       ByVal MTID As Integer,
                                       ByVal dRemDate As Date,
                                       Optional ByRef RemSum As Decimal = Nothing,
                                       Optional ByRef RemQty As Decimal = Nothing)

        ' The outputs are reset first, so a blank Storage, which skips the query, reports zero
        ' remainders.
        RemSum = 0 : RemQty = 0

        If Not String.IsNullOrWhiteSpace(Storage) Then
            Dim COLSum, COLQty As Integer

            Using _SelectCommand As New SqlClient.SqlCommand

                With _SelectCommand
                    .Connection = myBOS.Connection
                    .CommandTimeout = myBOS.ReportQueryTimeout
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_getMTRemForDateByStorage"

                    .Parameters.Add("@Storage", SqlDbType.NChar, 3).Value = Storage
                    .Parameters.Add("@MTID", SqlDbType.Int).Value = MTID
                    .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = dRemDate

                    Using myReader As SqlClient.SqlDataReader = .ExecuteReader()
                        With myReader

                            ' Chooses the procedure column that holds the sum: NCCSumm reads SUMM
                            ' and NCCVATSumm reads VATSUMM. For Unknown, COLSum is not set and is
                            ' never read because of the guard in the loop.
                            Select Case SummaType

                                Case SummaTypes.NCCSumm
                                    COLSum = .GetOrdinal("SUMM")
                                Case SummaTypes.NCCVATSumm
                                    COLSum = .GetOrdinal("VATSUMM")

                            End Select

                            COLQty = .GetOrdinal("QTY")

                            ' All returned rows are added together, so several rows for the
                            ' material give their total and no rows give zero.
                            Do While .Read

                                If SummaType <> SummaTypes.Unknown Then _
                                    RemSum += .GetDecimal(COLSum)

                                RemQty += .GetDecimal(COLQty)

                            Loop

                        End With
                    End Using

                End With

            End Using
        End If
    End Sub

    ''' <summary>
    ''' Like GetMTRemByStorageInner but also filtered by the account Acc, and it always reads both
    ''' the SUMM and QTY totals; a blank Storage gives zeros.
    ''' </summary>
    Public Sub GetMTRemByStorageAndAcc(ByVal Storage As String,
                                       ByVal MTID As Integer,
                                       ByVal Acc As String,
                                       ByVal dRemDate As Date,
                                       ByRef RemSum As Decimal,
                                       ByRef RemQty As Decimal)

        RemSum = 0 : RemQty = 0

        If Not String.IsNullOrWhiteSpace(Storage) Then
            Dim COLSum, COLQty As Integer

            Using _SelectCommand As New SqlClient.SqlCommand

                With _SelectCommand
                    .Connection = myBOS.Connection
                    .CommandTimeout = myBOS.ReportQueryTimeout
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_getMTRemForDateByStorageAndAcc"

                    .Parameters.Add("@Storage", SqlDbType.NChar, 3).Value = Storage
                    .Parameters.Add("@MTID", SqlDbType.Int).Value = MTID
                    .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = dRemDate
                    .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = Acc

                    Using myReader As SqlClient.SqlDataReader = .ExecuteReader()
                        With myReader

                            COLSum = .GetOrdinal("SUMM")

                            COLQty = .GetOrdinal("QTY")

                            Do While .Read

                                RemSum += .GetDecimal(COLSum)
                                RemQty += .GetDecimal(COLQty)

                            Loop

                        End With
                    End Using

                End With

            End Using
        End If
    End Sub


    ''' <summary>
    ''' Returns Materials's remainder for selected Date
    ''' </summary>    
    ''' <param name="SummaType">Type of remainder Sum(NCC Sum, NCC-VAT Sum or No Sum)</param>
    ''' <param name="MTID">ID of the Material</param>
    ''' <param name="dRemDate">Date for Remainder</param>
    ''' <param name="RemSum">Sum Remainder</param>
    ''' <param name="RemQty">Quantity Remainder in Materials's base measurement unit</param>
    ''' <remarks>Returned Quantity and Sum values depends on Type of Summa</remarks>
    Private Sub GetMTRemInner(ByVal SummaType As SummaTypes,
                              ByVal MTID As Integer,
                              ByVal dRemDate As Date,
                              Optional ByRef RemSum As Decimal = Nothing,
                              Optional ByRef RemQty As Decimal = Nothing)

        ' Unlike the storage variant, there is no blank-input guard: asp_getMTRemForDate always
        ' runs, with only the material and the date.
        RemSum = 0 : RemQty = 0
        Dim COLSum, COLQty As Integer

        Using _SelectCommand As New SqlClient.SqlCommand

            With _SelectCommand
                .Connection = myBOS.Connection
                .CommandTimeout = myBOS.ReportQueryTimeout
                .CommandType = CommandType.StoredProcedure
                .CommandText = "asp_getMTRemForDate"

                .Parameters.Add("@MTID", SqlDbType.Int).Value = MTID
                .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = dRemDate

                Using myReader As SqlClient.SqlDataReader = .ExecuteReader()
                    With myReader

                        Select Case SummaType

                            Case SummaTypes.NCCSumm
                                COLSum = .GetOrdinal("SUMM")
                            Case SummaTypes.NCCVATSumm
                                COLSum = .GetOrdinal("VATSUMM")

                        End Select

                        COLQty = .GetOrdinal("QTY")

                        ' The sum is added only when a sum type was requested, so for Unknown
                        ' RemSum stays at the 0 set above while the quantities of all rows are
                        ' totalled.
                        Do While .Read

                            If SummaType <> SummaTypes.Unknown Then _
                                RemSum += .GetDecimal(COLSum)

                            RemQty += .GetDecimal(COLQty)

                        Loop

                    End With
                End Using

            End With

        End Using

    End Sub

    ''' <summary>
    ''' Computes a material's cost and quantity remainder for one department and employee from QWHI
    ''' movements dated before dRemDate; a blank Department gives zeros.
    ''' </summary>
    Public Sub GetMTRemByDepAndEmpl(ByVal Department As String,
                                    ByVal MTID As Integer,
                                    ByVal EmplID As Integer,
                                    ByVal dRemDate As Date,
                                    ByRef RemSum As Decimal,
                                    ByRef RemQty As Decimal)

        RemSum = 0.0 : RemQty = 0.0

        If Not String.IsNullOrWhiteSpace(Department) Then
            Dim COLSum, COLQty As Integer

            Using _SelectCommand As New SqlClient.SqlCommand

                With _SelectCommand
                    .Connection = myBOS.Connection
                    .CommandTimeout = myBOS.ReportQueryTimeout
                    .CommandType = CommandType.Text
                    ' Rows with fDBCR 0 subtract and all others add, and IsNull turns an empty set
                    ' into 0. A row of 10 with fDBCR 1 and a row of 4 with fDBCR 0 give QTY 6.
                    ' With no GROUP BY, exactly one row comes back.
                    .CommandText =
                    "SELECT
         IsNull(Sum(CASE fDBCR WHEN 0 Then -fCOSTSUMM  ELSE fCOSTSUMM END), 0) AS SUMM
       , IsNull(Sum(CASE fDBCR WHEN 0 Then -fQTY ELSE fQTY END), 0 ) AS QTY
     FROM QWHI
     WHERE fFADEPARTMENT = @Department 
      And fEMPLID = @EmplID  
     And fMTID = @MTID And fDATE < @Date "
                    .Parameters.Add("@Department", SqlDbType.NChar, 3).Value = Department
                    .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID
                    .Parameters.Add("@MTID", SqlDbType.Int).Value = MTID
                    ' fDATE < @Date is strict, so movements dated dRemDate itself are left out and
                    ' the result is the remainder at the start of that date.
                    .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = dRemDate

                    Using myReader As SqlClient.SqlDataReader = .ExecuteReader()
                        With myReader

                            COLSum = .GetOrdinal("SUMM")
                            COLQty = .GetOrdinal("QTY")

                            Do While .Read

                                RemSum += .GetDecimal(COLSum)
                                RemQty += .GetDecimal(COLQty)

                            Loop

                        End With
                    End Using

                End With

            End Using
        End If

    End Sub

#End Region '/ Private Functions & Subs

#End Region '/ Public Factory Functions


#Region "Turns"

    Public Function GetMTTurnSum(ByVal SummaType As SummaTypes,
                                 ByVal dStartDate As Date,
                                 ByVal dEndDate As Date,
                                 ByVal MTID As Integer,
                                 ByVal Storage As String,
                                 ByVal SyntAccount As String,
                                 ByVal IsIncome As Boolean) _
                                 As Decimal

        Dim SumTurnSum As Decimal = 0

        ' SumTurnSum takes the dTurnSum output; the quantity is computed as well but dropped.
        GetMTTurnInner(SummaType, MTID, Storage, SyntAccount, dStartDate, dEndDate, IsIncome, SumTurnSum)

        Return SumTurnSum

    End Function

    Public Function GetMTTurnQty(ByVal dStartDate As Date, ByVal dEndDate As Date,
                               ByVal MTID As Integer,
                               ByVal Storage As String,
                               ByVal SyntAccount As String,
                               ByVal IsIncome As Boolean) As Decimal

        Dim SumTurnQty As Decimal = 0
        ' The empty argument skips the optional dTurnSum, and Unknown makes the query return a
        ' constant zero sum, so only the quantity matters.
        GetMTTurnInner(SummaTypes.Unknown, MTID, Storage, SyntAccount, dStartDate, dEndDate, IsIncome, , SumTurnQty)

        Return SumTurnQty

    End Function

    ''' <summary>
    ''' Totals a material's MTHI movements over a date range for one direction, optionally narrowed
    ''' to a storage and an account. The query groups by fDBCR, so at most one row per direction
    ''' comes back, and only the row matching IsIncome is added.
    ''' </summary>
    Public Sub GetMTTurnInner(ByVal SummaType As SummaTypes,
                         ByVal MTID As Integer,
                         ByVal Storage As String,
                         ByVal SyntAccount As String,
                         ByVal StartDate As Date, ByVal EndDate As Date,
                         ByVal IsIncome As Boolean,
                         Optional ByRef dTurnSum As Decimal = Nothing,
                         Optional ByRef dTurnQty As Decimal = Nothing)

        dTurnSum = 0.0 : dTurnQty = 0.0

        Dim COLSumma, COLQty, COLIsIncome As Integer

        Using ListSelect As New SqlClient.SqlCommand()

            With ListSelect
                .Connection = myBOS.Connection
                .CommandTimeout = myBOS.ReportQueryTimeout
                .CommandText = "SELECT fDBCR "

                ' The SUMM column always exists: for a type other than NCCSumm or NCCVATSumm it is
                ' a constant 0 cast to money, so GetOrdinal("SUMM") below does not fail and the
                ' sum output stays 0.
                Select Case SummaType

                    Case SummaTypes.NCCSumm
                        .CommandText &= ", SUM(fCOSTSUMM) AS SUMM "

                    Case SummaTypes.NCCVATSumm
                        .CommandText &= ", SUM(fCOSTVATSUMM) AS SUMM "

                    Case Else
                        .CommandText &= ", CAST(0 as money) AS SUMM"
                End Select

                .CommandText &= ", SUM(fQTY) AS QTY " &
                " FROM MTHI " &
                " WHERE fMTID = @MTID "

                ' A blank Storage or SyntAccount drops that filter entirely instead of matching an
                ' empty value. Each added clause starts with And after the fMTID condition.
                If Not String.IsNullOrWhiteSpace(Storage) Then
                    .CommandText &= "And fSTORAGE = @Storage "
                    .Parameters.Add("@Storage", SqlDbType.NChar, 3).Value = Storage
                End If

                If Not String.IsNullOrWhiteSpace(SyntAccount) Then
                    .CommandText &= "And fACC = @Acc "
                    .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = SyntAccount
                End If

                ' BETWEEN includes both ends, so movements dated StartDate and EndDate are
                ' counted.
                .CommandText &= "And fDATE BETWEEN @StartDate And @EndDate " &
                "GROUP BY fDBCR "
                .Parameters.Add("@MTID", SqlDbType.Int).Value = MTID
                .Parameters.Add("@StartDate", SqlDbType.SmallDateTime).Value = StartDate
                .Parameters.Add("@EndDate", SqlDbType.SmallDateTime).Value = EndDate

                Using _Reader As SqlClient.SqlDataReader = .ExecuteReader()
                    With _Reader

                        COLSumma = .GetOrdinal("SUMM")
                        COLQty = .GetOrdinal("QTY")
                        COLIsIncome = .GetOrdinal("fDBCR")

                        Do While .Read

                            ' Keeps the row whose direction matches IsIncome. With IsIncome True,
                            ' a row with fDBCR 1 gives (Not True) Xor True = True and is added,
                            ' while fDBCR 0 gives True Xor True = False and is skipped. IsIncome
                            ' False picks the fDBCR 0 row.
                            If (Not .GetBoolean(COLIsIncome)) Xor IsIncome Then
                                dTurnSum += .GetDecimal(COLSumma)
                                dTurnQty += .GetDecimal(COLQty)
                            End If

                        Loop

                    End With
                End Using
            End With
        End Using

    End Sub

#End Region '/ Turns

End Class
