' Builds and runs a fixed-asset depreciation report query, returning one row per inventory item,
' department, responsible employee and calculation kind, with the period's depreciation sum. The
' constructor loads the calculation captions and refreshes the type, employee and department
' caches. MakeSQLCommand then assembles the SQL from the filter properties, which must be set
' before the base class runs it. For each result row, BeforeFillRows stores the column ordinals
' once and ProcessDataReaderRow builds a DataRow from the row. Each DataRow is linked to cached
' directory rows, and ReferenceValue serves lookups from those cached rows.
Imports System.Data.SqlClient
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.DirectoriesInner
Imports QuataVik.Core
Imports QuataVik.Core.DirectoriesInner
Imports QuataVik.Core.MetaData

Namespace Reports

Public Class FAByDepAndResPersReportDataProvider
    Inherits DataProviderBase(Of FAByDepAndResPersReportDataProvider.DataRow, BusinessObjectsServer)

    Friend Sub New(bos As BusinessObjectsServer)
        MyBase.New(bos)
        LockMode = LockReplacmentMode.ReadUnCommitted
        faCalculations = bos.Data.GetFACalculationsDataProviderInnerDir
        ' The calculation directory is executed here so that ProcessDataReaderRow can turn each
        ' fCALC key into a caption.
        faCalculations.Execute(Nothing)
        bos.Cache.FATypes.ReloadIfNecessary()
        bos.Cache.Employees.ReloadIfNecessary()
        bos.Cache.FADepartments.ReloadIfNecessary()
        Schema = New ExtendableRowSchema(GetType(FAByDepAndResPersReportDataProvider.DataRow))
    End Sub

    Protected Overrides Function MakeSQLCommand() As SqlClient.SqlCommand
        Dim sqlQueryBase, sqlQueryFrom, sqlQueryAmtCalc, sqlQueryTaxCalc, sqlComplete As String

        sqlQueryBase = " SELECT INV.fCARD, INV.fINVNUMCODE, INV.fCAPTION, AMT.fDEPART , IsNull(EMPL.fEMPLCODE, '')  AS fEMPLCODE, INV.fTYPE, INV.fGROUP, INV.fDATEIN "

        sqlQueryFrom = " FROM FAAMTLIST AS AMT WITH(#Lock#)         INNER JOIN FAOPERATIONS AS OPER WITH(#Lock#)                 ON (AMT.fOPID = OPER.fOPID)         INNER JOIN FAINVNUM AS INV WITH(#Lock#)                 ON (AMT.fINVNUMID = INV.fINVNUMID)    LEFT OUTER JOIN EMPLOYEES AS EMPL WITH(#Lock#)                 ON (AMT.fEMPLIDRESP = EMPL.fEMPLID) "

        ' The FATYPES join is added only when a type filter may be used. The type condition itself
        ' is added only in the ElseIf below, when InvNumID is exactly -1.
        If InvNumID <= 0 AndAlso Not String.IsNullOrWhiteSpace(Type) Then
            sqlQueryFrom += "   INNER JOIN FATYPES AS FT WITH(#Lock#)            ON (FT.fCODE = INV.fTYPE) "
        End If

        sqlQueryFrom += " WHERE OPER.fDATE BETWEEN @StartDate AND @EndDate "


        Dim cmd As New SqlCommand
        With cmd
            ' -1 means no inventory filter. An inventory filter takes priority, so any Type value
            ' is then ignored.
            If InvNumID <> -1 Then
                sqlQueryFrom += " AND AMT.fINVNUMID = @InvNumID "
                .Parameters.Add("@InvNumID", SqlDbType.Int).Value = InvNumID
            ElseIf Not String.IsNullOrWhiteSpace(Type) Then
                ' Passing True to the cache lookup, a missing type code raises a report error
                ' instead of letting the query return nothing.
                Dim row As FATypesCacheRow = BOS.Cache.FATypes.GetFATypeByCode(Type, True)
                If row Is Nothing Then
                    Throw New ASException(String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.FATypeCodeNotExist, Type.Trim()))
                End If

                ' Matches the chosen type and every type nested under it. For example, a path of
                ' "01!05" yields the pattern "01!05!%", which matches "01!05!02" but not "01!050".
                sqlQueryFrom += " AND (FT.fCODE = @FAType OR FT.fPATH LIKE @Path) "
                .Parameters.Add("@FAType", SqlDbType.NChar, 3).Value = Type
                .Parameters.Add("@Path", SqlDbType.NVarChar, 34).Value = row.Path.Trim & "!%"
            End If
            If Not String.IsNullOrWhiteSpace(Department) Then
                sqlQueryFrom += " AND AMT.fDEPART = @Depart "
                .Parameters.Add("@Depart", SqlDbType.NChar, 3).Value = Department
            End If
            ' -1 means all responsible employees.
            If EmplID <> -1 Then
                sqlQueryFrom += " AND AMT.fEMPLIDRESP = @EmplID "
                .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID
            End If

            ' The grouping is taken from the source table's department and responsible employee,
            ' so one item listed under two departments or two employees appears as separate rows.
            sqlQueryFrom += " GROUP BY AMT.fINVNUMID, INV.fINVNUMCODE, INV.fCARD, INV.fCAPTION, INV.fTYPE , INV.fGROUP, INV.fDATEIN, AMT.fDEPART, EMPL.fEMPLCODE "

            sqlComplete = sqlQueryBase
            ' The FROM, WHERE and GROUP BY text is complete at this point, so both halves carry
            ' identical filters and share one set of parameters. HAVING drops groups whose sum is
            ' zero. The constant '1' or '2' in fCALC marks which sum a row holds.
            sqlQueryAmtCalc = ", SUM(AMT.fFINDEPSUM) AS fDEPRAMT, '1' AS fCALC " & sqlQueryFrom & " HAVING SUM(AMT.fFINDEPSUM) <> 0 "
            sqlQueryTaxCalc = ", SUM(AMT.fTAXDEPSUM) AS fDEPRAMT, '2' AS fCALC " & sqlQueryFrom & " HAVING SUM(AMT.fTAXDEPSUM) <> 0 "

            Dim sqlSumCalcQuery As String
            sqlSumCalcQuery = ""
            ' Calc is tested as a substring, so "12" selects both financial and tax depreciation
            ' and "2" selects only tax.
            If Calc.Contains("1") Then
                sqlSumCalcQuery = sqlQueryAmtCalc
            End If
            If Calc.Contains("2") Then
                If Not String.IsNullOrWhiteSpace(sqlSumCalcQuery) Then
                    ' Because fCALC differs between the halves, UNION never merges a financial row
                    ' with a tax row.
                    sqlSumCalcQuery = sqlSumCalcQuery & " UNION " & sqlQueryBase & sqlQueryTaxCalc
                Else
                    sqlSumCalcQuery = sqlQueryTaxCalc
                End If
            End If

            sqlComplete += sqlSumCalcQuery

            .Connection = BOS.Connection
            .CommandTimeout = BOS.ReportQueryTimeout
            ' Rows sort by card and inventory code, with financial before tax for each item, and
            ' larger amounts first.
            .CommandText = sqlComplete & " ORDER BY INV.fCARD, INV.fINVNUMCODE, fCALC, fDEPRAMT DESC "
            .Parameters.Add("@StartDate", SqlDbType.SmallDateTime).Value = StartDate
            .Parameters.Add("@EndDate", SqlDbType.SmallDateTime).Value = EndDate
        End With

        Return cmd
    End Function

    Private fCardOrdinal, fInvNumCodeOrdinal, fCaptionOrdinal, fCalcOrdinal As Integer
    Private fDepartmentOrdinal, fEmplCodeOrdinale, fDeprAmtOrdinal, fTypeOrdinal As Integer
    Private fGroupOrdinal, fDateInOrdinal As Integer

    ''' <summary>
    ''' Ordinals are looked up by name once per reader, so the per-row code does not depend on
    ''' column order and avoids repeated name lookups.
    ''' </summary>
    Protected Overrides Sub BeforeFillRows(reader As SqlDataReader)
        With reader
            fCardOrdinal = .GetOrdinal("fCARD")
            fInvNumCodeOrdinal = .GetOrdinal("fINVNUMCODE")
            fCaptionOrdinal = .GetOrdinal("fCAPTION")
            fCalcOrdinal = .GetOrdinal("fCALC")
            fDepartmentOrdinal = .GetOrdinal("fDEPART")
            fEmplCodeOrdinale = .GetOrdinal("fEMPLCODE")
            fDeprAmtOrdinal = .GetOrdinal("fDEPRAMT")
            fTypeOrdinal = .GetOrdinal("fTYPE")
            fGroupOrdinal = .GetOrdinal("fGROUP")
            fDateInOrdinal = .GetOrdinal("fDATEIN")
        End With
    End Sub

    Protected Overrides Sub ProcessDataReaderRow(reader As SqlDataReader)
        Dim r As New DataRow(Schema)
        With r
            .Card = reader.GetString(fCardOrdinal)
            .InvNumCode = reader.GetString(fInvNumCodeOrdinal)
            .Caption = reader.GetString(fCaptionOrdinal)
            .CalcCaption = faCalculations.GetValueByKey(reader.GetString(fCalcOrdinal))
            .Department = reader.GetString(fDepartmentOrdinal)
            ' fEMPLCODE is wrapped in IsNull in the query, so rows with no responsible employee
            ' read as an empty string here instead of failing on a null.
            .EmplCode = reader.GetString(fEmplCodeOrdinale)
            .DeprAMT = reader.GetDecimal(fDeprAmtOrdinal)
            .Type = reader.GetString(fTypeOrdinal)
            .Group = reader.GetString(fGroupOrdinal)
            .DateIn = reader.GetDateTime(fDateInOrdinal)

            ' Passing False to these cache lookups, presumably an unknown code just leaves the
            ' link empty, which ReferenceValue treats as no value.
            .FATypeRow = BOS.Cache.FATypes.GetFATypeByCode(.Type, False)
            .FADepartmentRow = BOS.Cache.FADepartments.GetFADepartmentByCode(.Department, False, False)
            .FAEmployeeRow = BOS.Cache.Employees.GetEmployeeByCode(.EmplCode, False)
        End With

        AddRow(r)
    End Sub

    Public Class DataRow
        Inherits ExtendableRow

        Public Property Card As String = ""
        Public Property InvNumCode As String = ""
        Public Property Caption As String = ""
        Public Property CalcCaption As String = ""
        Public Property Department As String = ""
        Public Property EmplCode As String = ""
        Public Property DeprAMT As Decimal
        Public Property Type As String = ""
        Public Property Group As String = ""
        Public Property DateIn As Date

        Public Property FATypeRow As FATypesCacheRow
        Public Property FADepartmentRow As FADepartmentsCacheRow
        Public Property FAEmployeeRow As EmployeesCacheRow

        Public Sub New(schema As ExtendableRowSchema)
            MyBase.New(schema)
        End Sub

        ''' <summary>
        ''' Chooses the cached directory row by the prefix of Source and lets it resolve the full
        ''' Source. The result is Nothing when the prefix matches none of the three or the linked
        ''' row is absent.
        ''' </summary>
        Public Overrides Function ReferenceValue(Name As String, Source As String) As Object
            If Source.StartsWith("FAType") Then
                If FATypeRow IsNot Nothing Then
                    Return FATypeRow.GetReferenceValue(Source)
                End If
            ElseIf Source.StartsWith("FADep") Then
                If FADepartmentRow IsNot Nothing Then
                    Return FADepartmentRow.GetReferenceValue(Source)
                End If
            ElseIf Source.StartsWith("Empl") AndAlso FAEmployeeRow IsNot Nothing Then
                Return FAEmployeeRow.GetReferenceValue(Source)
            End If
            Return Nothing
        End Function
    End Class

    Public Property StartDate As Date
    Public Property EndDate As Date
    ''' <summary>
    ''' -1 disables this filter. Any other value, including the default 0, is used as an inventory
    ''' ID.
    ''' </summary>
    Public Property InvNumID As Integer
    ''' <summary>
    ''' Should contain "1", "2" or both to choose which depreciation sums are queried.
    ''' </summary>
    Public Property Calc As String = ""
    Public Property Type As String = ""
    Public Property Department As String = ""
    Public Property EmplID As Integer
    Private faCalculations As FACalculationsDataProvider
End Class

End Namespace
