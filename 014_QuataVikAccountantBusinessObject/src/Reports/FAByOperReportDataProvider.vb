' Builds the rows of a fixed-asset report that lists operations per inventory number, with cost
' and depreciation movements and opening balances. The constructor loads the calculation and
' document-type lookups and refreshes the asset type, employee and department caches. The filter
' properties shape the SQL that InnerMakeUpdatedSQLCommand builds for both the full and the
' single-document command. BeforeFillRows must run before ProcessDataReaderRow, because it fills
' the ordinal fields that ProcessDataReaderRow reads for every record. AfterFillRows needs Rows to
' be complete and ordered, because it derives each row's opening balance from the rows before it.
Imports System.Data.SqlClient
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.DirectoriesInner
Imports QuataVik.Core

Namespace Reports
	Public Class FAByOperReportDataProvider
        Inherits UpdatableDataProviderBase(Of FAByOperReportDataProvider.DataRow, BusinessObjectsServer)

		''' <summary>
		''' One report line: a single operation on one inventory number under one calculation ("1"
		''' or "2"). Its movement amounts are split into In and Out columns, and it holds cache rows
		''' for its department, employee and type references.
		''' </summary>
		Public Class DataRow
            Inherits ExtendableRow
            Implements IMatchedUpdateKey

            ''' <summary>
            ''' Document identifier taken from OPER.fISN; Matched compares update keys against it,
            ''' so every row of one document answers to the same key.
            ''' </summary>
            Public Property ISN As Guid
            Public Property [Date] As DateTime
            Public Property Oper As String
            Public Property OperName As String
            Public Property OpID As Long
            Public Property Card As String
            Public Property InvNumCode As String
            Public Property InvNumID As Integer
            Public Property Caption As String

            Public Property Calc As String
            Public Property CalcCaption As String

            Public Property DocNum As String
            Public Property DocType As DocumentType

            ''' <summary>
            ''' The opening balances (the RemS pair) are filled in AfterFillRows. Each In/Out pair
            ''' comes from one signed sum in ProcessDataReaderRow, so In minus Out always equals
            ''' that sum.
            ''' </summary>
            Public Property CostRemS As Decimal
            Public Property CostRemIn As Decimal
            Public Property CostRemOut As Decimal
            Public Property DeprRemS As Decimal
            Public Property DeprRemIn As Decimal
            Public Property DeprRemOut As Decimal

            ''' <summary>
            ''' For AMT and STR operations the Out location and responsible person copy the In
            ''' values; for other operations they come from separate columns.
            ''' </summary>
            Public Property FALocateIn As String
            Public Property FALocateInDepartmentRow As FADepartmentsCacheRow
            Public Property MatRespIn As String
            Public Property FAMatRespInEmployeeRow As EmployeesCacheRow

            Public Property FALocateOut As String
            Public Property FALocateOutDepartmentRow As FADepartmentsCacheRow
            Public Property MatRespOut As String
            Public Property FAMatRespOutEmployeeRow As EmployeesCacheRow

            Public Property Type As String
            Public Property FATypeRow As FATypesCacheRow

            Public Property Comment As String

            Public Property Group As String
            Public Property DateIn As DateTime

            ''' <summary>
            ''' Sets every string property to an empty string, so none of them is Nothing before
            ''' ProcessDataReaderRow fills it.
            ''' </summary>
            Public Sub New(ByVal schema As MetaData.ExtendableRowSchema)
                MyBase.New(schema)

                Oper = ""
                OperName = ""
                Card = ""
                InvNumCode = ""
                Caption = ""
                Calc = ""
                CalcCaption = ""

                DocNum = ""
                FALocateIn = ""
                MatRespIn = ""
                FALocateOut = ""
                MatRespOut = ""
                Type = ""
                Comment = ""
                Group = ""
            End Sub

            ''' <summary>
            ''' The key must be a boxed Guid; DirectCast throws InvalidCastException for a value of
            ''' any other type.
            ''' </summary>
            Public Function Matched(ByVal key As Object) As Boolean Implements IMatchedUpdateKey.Matched
                Return DirectCast(key, Guid) = ISN
            End Function

            ''' <summary>
            ''' Picks the cache row by the prefix of Name and delegates to it. Returns Nothing when
            ''' no prefix matches or when the lookup found no cache row.
            ''' </summary>
            Public Overrides Function ReferenceValue(ByVal Name As String, ByVal Source As String) As Object
                If Name.StartsWith("FAType") Then
                    If FATypeRow IsNot Nothing Then
                        ' FAType references pass Source through unchanged.
                        Return FATypeRow.GetReferenceValue(Source)
                    End If
                ElseIf Name.StartsWith("DEPINFADep") Then
                    If FALocateInDepartmentRow IsNot Nothing Then
                        ' Drops the first five characters of Source, the length of "DEPIN", before
                        ' asking the department row.
                        Return FALocateInDepartmentRow.GetReferenceValue(Source.Substring(5))
                    End If
                ElseIf Name.StartsWith("DEPOUTFADep") Then
                    If FALocateOutDepartmentRow IsNot Nothing Then
                        ' Drops six characters, the length of "DEPOUT".
                        Return FALocateOutDepartmentRow.GetReferenceValue(Source.Substring(6))
                    End If
                ElseIf Name.StartsWith("EMPLINEmpl") Then
                    If FAMatRespInEmployeeRow IsNot Nothing Then
                        ' Drops six characters, the length of "EMPLIN".
                        Return FAMatRespInEmployeeRow.GetReferenceValue(Source.Substring(6))
                    End If
                ElseIf Name.StartsWith("EMPLOUTEmpl") Then
                    If FAMatRespOutEmployeeRow IsNot Nothing Then
                        ' Drops seven characters, the length of "EMPLOUT".
                        Return FAMatRespOutEmployeeRow.GetReferenceValue(Source.Substring(7))
                    End If
                End If
                Return Nothing
            End Function
        End Class

        ''' <summary>
        ''' Report period; the date filter is applied only when both bounds are set.
        ''' </summary>
        Public Property StartDate As Date? = Nothing
        Public Property EndDate As Date? = Nothing
        ''' <summary>
        ''' Has no initializer, so it starts at 0. Any value other than -1 filters on that inventory
        ''' number, and only -1 lets the Type filter apply.
        ''' </summary>
        Public Property InvNumID As Integer
        ''' <summary>
        ''' Selects the calculations to include: a value containing "1" adds financial rows, and one
        ''' containing "2" adds tax rows.
        ''' </summary>
        Public Property Calc As String = ""
        Public Property Type As String = ""
        ''' <summary>
        ''' Comma-separated operation codes that restrict OPER.fOP.
        ''' </summary>
        Public Property OP As String = ""
        ''' <summary>
        ''' When set and no explicit key is passed, the query is restricted to this document and
        ''' returned without ORDER BY.
        ''' </summary>
        Public Property DocISN As Guid = Guid.Empty

        ''' <summary>
        ''' Column ordinals resolved once in BeforeFillRows and reused for every record in
        ''' ProcessDataReaderRow.
        ''' </summary>
        Dim fISNOrdinal As Integer
        Dim fDateOrdinal As Integer
        Dim fOPOrdinal As Integer
        Dim fOPIDOrdinal As Integer
        Dim fCardOrdinal As Integer
        Dim fInvNumIDOrdinal As Integer
        Dim fInvNumCodeOrdinal As Integer
        Dim fCaptionOrdinal As Integer
        Dim fDocNumOrdinal As Integer
        Dim fDocTypeOrdinal As Integer

        Dim fDepartOutOrdinal As Integer
        Dim fEmplCodeRespOutOrdinal As Integer
        Dim fDepartOrdinal As Integer
        Dim fEmplCodeRespInOrdinal As Integer
        Dim fDepartINOrdinal As Integer
        Dim fEmplCodeRespInINOrdinal As Integer
        Dim fTypeOrdinal As Integer
        Dim fCommentOrdinal As Integer
        Dim fCalcOrdinal As Integer
        Dim fDepSumOrdinal As Integer
        Dim fBalSumOrdinal As Integer
        Dim fGroupOrdinal As Integer
        Dim fDateInOrdinal As Integer

		''' <summary>
		''' Lookups that turn calculation and operation codes into captions for each row.
		''' </summary>
		Dim faCalculations As FACalculationsDataProvider
        Dim faDocTypes As FADocTypeDataProvider

        Friend Sub New(ByVal bos As BusinessObjectsServer)
			MyBase.New(bos)

            ' Set before any command is built; every table in the generated SQL carries a
            ' WITH(#Lock#) hint placeholder.
            Me.LockMode = LockReplacmentMode.ReadUnCommitted

            ' Both lookups are executed once here and kept for the provider's lifetime.
            faCalculations = bos.Data.GetFACalculationsDataProviderInnerDir
            faCalculations.Execute()
            faDocTypes = bos.Data.GetFADocumentTypesDataProviderInnerDir
            faDocTypes.Execute()

            Me.Schema = New Core.MetaData.ExtendableRowSchema(GetType(DataRow))

            ' Refreshed here because ProcessDataReaderRow and the Type filter read these caches
            ' without reloading them.
            bos.Cache.FATypes.ReloadIfNecessary()
            bos.Cache.Employees.ReloadIfNecessary()
            bos.Cache.FADepartments.ReloadIfNecessary()
        End Sub

        ''' <summary>
        ''' Full and keyed commands share one builder; with no key passed, the builder falls back to
        ''' DocISN.
        ''' </summary>
        Protected Overrides Function MakeSQLCommand() As SqlClient.SqlCommand
            Return InnerMakeUpdatedSQLCommand()
        End Function

        Protected Overrides Function MakeUpdatedSQLCommand(key As Object) As SqlClient.SqlCommand
            Return InnerMakeUpdatedSQLCommand(key)
        End Function

        Private Function InnerMakeUpdatedSQLCommand(Optional key As Object = Nothing) As SqlClient.SqlCommand
            Dim result As New SqlClient.SqlCommand

            ' With no key, a set DocISN acts as the key, so document-limited reports and
            ' single-document refreshes share one path.
            If key Is Nothing Then
                If (DocISN <> Guid.Empty) Then
                    key = DocISN
                End If
            End If

            Dim common_sql As String

            ' Select list shared by both calculation branches. It is repeated after UNION so that
            ' each branch has the same columns, followed by that branch's fCALC, fDEPSUM and
            ' fBALSUM.
            Dim sql As String = "" &
                " SELECT OPER.fISN, OPER.fDATE, OPER.fOP, OPER.fOPID, INV.fCARD, INV.fINVNUMCODE " &
                ", INV.fINVNUMID, INV.fCAPTION, INV.fGROUP, INV.fDATEIN, DOC.fDOCNUM, DOC.fDOCTYPE" &
                ", OPER.fDEPARTOUT " &
                ", IsNull(EMPL2.fEMPLCODE, '') AS fEMPLCODERESPOUT" &
                ", AMT.fDEPART " &
                ", IsNull(EMPL1.fEMPLCODE, '') AS fEMPLCODERESPIN" &
                ", INV.fTYPE" &
                ", DOC.fCOMMENT " &
                ", IsNull(EMPL3.fEMPLCODE, '') AS fEMPLCODERESPININ" &
                ", OPER.fDEPARTIN "
            ' FROM, JOIN and WHERE text common to both branches. CALC and the three employee joins
            ' are outer, so an operation without a calculation line or a responsible person still
            ' appears. In that case IsNull turns a missing employee code into an empty string and
            ' a missing balance into 0.
            common_sql = "" &
                " FROM FAOPERATIONS AS OPER WITH(#Lock#)" &
                "         INNER JOIN FAAMTLIST AS AMT WITH(#Lock#)" &
                "                 ON (AMT.fOPID = OPER.fOPID)" &
                "         INNER JOIN FAINVNUM AS INV WITH(#Lock#)" &
                "                 ON (INV.fINVNUMID = AMT.fINVNUMID)" &
                "         INNER JOIN DOCUMENTS AS DOC WITH(#Lock#)" &
                "                 ON (DOC.fISN = OPER.fISN) " &
                "   LEFT OUTER JOIN FACALCLIST AS CALC WITH(#Lock#)" &
                "                 ON (CALC.fOPID = AMT.fOPID AND CALC.fINVNUMID = AMT.fINVNUMID) " &
                "   LEFT OUTER JOIN EMPLOYEES AS EMPL1 WITH(#Lock#)" &
                "                 ON (EMPL1.fEMPLID = AMT.fEMPLIDRESP) " &
                "   LEFT OUTER JOIN EMPLOYEES AS EMPL2 WITH(#Lock#)" &
                "                 ON (EMPL2.fEMPLID = OPER.fEMPLIDRESPOUT) " &
                "   LEFT OUTER JOIN EMPLOYEES AS EMPL3 WITH(#Lock#)" &
                "                 ON (EMPL3.fEMPLID = OPER.fEMPLIDRESPIN)" &
                " "
            ' FATYPES is joined only for a type filter, since the type condition below refers to
            ' FT.
            If InvNumID <= 0 AndAlso Not String.IsNullOrWhiteSpace(Type) Then
                common_sql &= "" &
                        "   INNER JOIN FATYPES AS FT WITH(#Lock#) " &
                        "           ON (FT.fCODE = INV.fTYPE)" &
                        " "
            End If

            If StartDate IsNot Nothing AndAlso EndDate IsNot Nothing Then
                common_sql &= " WHERE OPER.fDATE BETWEEN @StartDate AND @EndDate "
            Else
                ' WHERE 1 = 1 lets every later condition be appended with AND, whether or not the
                ' date filter was added.
                common_sql &= " WHERE 1 = 1 "
            End If

            With result
                .Connection = BOS.Connection
                .CommandTimeout = BOS.ReportQueryTimeout


                ' InvNumID takes precedence; the type filter is used only when InvNumID is exactly
                ' -1.
                If InvNumID <> -1 Then
                    common_sql &= " AND AMT.fINVNUMID = @InvNumID "
                    .Parameters.Add("@InvNumID", SqlDbType.Int).Value = InvNumID
                ElseIf Not String.IsNullOrWhiteSpace(Type) Then
                    ' The type must exist in the cache because its Path builds the LIKE pattern;
                    ' an unknown code raises an ASException carrying the trimmed code.
                    Dim fatype As FATypesCacheRow = BOS.Cache.FATypes.GetFATypeByCode(Type, True)
                    If fatype Is Nothing Then
                        Throw New ASException(String.Format(Resources.Resources.FATypeCodeNotExist, Type.Trim))
                    End If

                    ' Matches the type itself or any type whose path begins with this type's path
                    ' followed by "!". For a path "X!Y" the pattern is "X!Y!%".
                    common_sql &= " AND (FT.fCODE = @FAType OR FT.fPATH LIKE @Path) "
                    .Parameters.Add("@FAType", SqlDbType.NChar, 3).Value = Type
                    .Parameters.Add("@Path", SqlDbType.NVarChar, 34).Value = fatype.Path.Trim & "!%"
                End If

                If Not String.IsNullOrWhiteSpace(OP) Then
                    ' CreateListCondition turns the comma-separated codes into a condition on
                    ' OPER.fOP.
                    common_sql &= ("+ " & OP).CreateListCondition("OPER.fOP", ",", True) & " "
                End If

                ' A key restricts the result to the operations of one document.
                If key IsNot Nothing Then
                    common_sql &= " AND OPER.fISN = @ISN "
                    .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = CType(key, Guid)
                End If

                Dim calc1 As String = ""
                ' Financial branch: tagged '1', it takes depreciation from fFINDEPSUM and the
                ' balance from fFINBALSUM, which is 0 when there is no calculation line. The tax
                ' branch below uses the TAX columns and is tagged '2'.
                Dim remSQL1 As String = ", '1' AS fCALC, AMT.fFINDEPSUM AS fDEPSUM " &
                    ", IsNull(CALC.fFINBALSUM, 0) AS fBALSUM " & common_sql
                Dim remSQL2 As String = ", '2' AS fCALC, AMT.fTAXDEPSUM  AS fDEPSUM " &
                    ", IsNull(CALC.fTAXBALSUM, 0) AS fBALSUM " & common_sql
                ' With Calc "12" the text becomes select + branch 1 + UNION + select + branch 2;
                ' with only "2" it is select + branch 2. UNION also drops rows that are identical
                ' in every column.
                If Calc.Contains("1") Then
                    calc1 = remSQL1
                End If
                If Calc.Contains("2") Then
                    If Not String.IsNullOrWhiteSpace(calc1) Then
                        calc1 = calc1 & " UNION " & sql & remSQL2
                    Else
                        calc1 = remSQL2
                    End If
                End If
                sql = sql & calc1

                .CommandText = sql

                ' AfterFillRows relies on this ordering by card, inventory code, date and
                ' operation id to walk each inventory number's rows together and in time order.
                ' Single-document queries skip it.
                If key Is Nothing Then
                    .CommandText = .CommandText & " ORDER BY INV.fCARD, INV.fINVNUMCODE, OPER.fDATE, OPER.fOPID "
                End If

                ' Named SqlClient parameters may be added after the command text is set; they are
                ' added only when the WHERE clause uses them.
                If StartDate IsNot Nothing AndAlso EndDate IsNot Nothing Then
                    .Parameters.Add("@StartDate", SqlDbType.SmallDateTime).Value = StartDate.Value
                    .Parameters.Add("@EndDate", SqlDbType.SmallDateTime).Value = EndDate.Value
                End If
            End With

            Return result
        End Function

        ''' <summary>
        ''' Looking the ordinals up once avoids a name search for every record; the names must match
        ''' the aliases in the SELECT.
        ''' </summary>
        Protected Overrides Sub BeforeFillRows(ByVal reader As SqlClient.SqlDataReader)
            With reader
                fISNOrdinal = .GetOrdinal("fISN")
                fDateOrdinal = .GetOrdinal("fDATE")
                fOPOrdinal = .GetOrdinal("fOP")
                fOPIDOrdinal = .GetOrdinal("fOPID")
                fCardOrdinal = .GetOrdinal("fCARD")
                fInvNumIDOrdinal = .GetOrdinal("fINVNUMID")
                fInvNumCodeOrdinal = .GetOrdinal("fINVNUMCODE")
                fCaptionOrdinal = .GetOrdinal("fCAPTION")
                fDocNumOrdinal = .GetOrdinal("fDOCNUM")
                fDocTypeOrdinal = .GetOrdinal("fDOCTYPE")

                fDepartOutOrdinal = .GetOrdinal("fDEPARTOUT")
                fEmplCodeRespOutOrdinal = .GetOrdinal("fEMPLCODERESPOUT")
                fDepartOrdinal = .GetOrdinal("fDEPART")
                fEmplCodeRespInOrdinal = .GetOrdinal("fEMPLCODERESPIN")
                fDepartINOrdinal = .GetOrdinal("fDEPARTIN")
                fEmplCodeRespInINOrdinal = .GetOrdinal("fEMPLCODERESPININ")
                fCommentOrdinal = .GetOrdinal("fCOMMENT")
                fTypeOrdinal = .GetOrdinal("fTYPE")
                fCalcOrdinal = .GetOrdinal("fCALC")
                fDepSumOrdinal = .GetOrdinal("fDEPSUM")
                fBalSumOrdinal = .GetOrdinal("fBALSUM")
                fGroupOrdinal = .GetOrdinal("fGROUP")
                fDateInOrdinal = .GetOrdinal("fDATEIN")
            End With
        End Sub

        ''' <summary>
        ''' Builds one DataRow per record and adds it to Rows, unless it is an AMT operation with
        ''' zero depreciation.
        ''' </summary>
        Protected Overrides Sub ProcessDataReaderRow(ByVal reader As SqlClient.SqlDataReader)
            Dim row As New DataRow(Schema)

            With row
                .ISN = reader.GetGuid(fISNOrdinal)
                .Date = reader.GetDateTime(fDateOrdinal)
                .Oper = reader.GetString(fOPOrdinal)
                ' The operation name comes from the document-type lookup, keyed by the operation
                ' code.
                .OperName = faDocTypes.GetValueByKey(.Oper)
                .OpID = reader.GetInt64(fOPIDOrdinal)
                .Card = reader.GetString(fCardOrdinal)
                .InvNumID = reader.GetInt32(fInvNumIDOrdinal)
                .InvNumCode = reader.GetString(fInvNumCodeOrdinal)
                .Caption = reader.GetString(fCaptionOrdinal)
                .DocNum = reader.GetString(fDocNumOrdinal)
                ' fDOCTYPE is read as a byte and converted to DocumentType.
                .DocType = reader.GetByte(fDocTypeOrdinal)
                .Group = reader.GetString(fGroupOrdinal)
                .DateIn = reader.GetDateTime(fDateInOrdinal)
                .FALocateInDepartmentRow = BOS.Cache.FADepartments.GetFADepartmentByCode(.FALocateIn)

                ' AMT and STR lines take the location and responsible person from the amount list
                ' and use them for both In and Out. Other operations read Out from OPER.fDEPARTOUT
                ' and its employee, and In from OPER.fDEPARTIN and its employee.
                If .Oper = "AMT" OrElse .Oper = "STR" Then
                    .FALocateIn = reader.GetString(fDepartOrdinal)
                    .FALocateInDepartmentRow = BOS.Cache.FADepartments.GetFADepartmentByCode(.FALocateIn)
                    .MatRespIn = reader.GetString(fEmplCodeRespInOrdinal)
                    .FAMatRespInEmployeeRow = BOS.Cache.Employees.GetEmployeeByCode(.MatRespIn)

                    .FALocateOut = .FALocateIn
                    .FALocateOutDepartmentRow = BOS.Cache.FADepartments.GetFADepartmentByCode(.FALocateOut)
                    .MatRespOut = .MatRespIn
                    .FAMatRespOutEmployeeRow = BOS.Cache.Employees.GetEmployeeByCode(.MatRespOut)
                Else
                    .FALocateOut = reader.GetString(fDepartOutOrdinal)
                    .FALocateOutDepartmentRow = BOS.Cache.FADepartments.GetFADepartmentByCode(.FALocateOut)
                    .MatRespOut = reader.GetString(fEmplCodeRespOutOrdinal)
                    .FAMatRespOutEmployeeRow = BOS.Cache.Employees.GetEmployeeByCode(.MatRespOut)

                    .FALocateIn = reader.GetString(fDepartINOrdinal)
                    .FALocateInDepartmentRow = BOS.Cache.FADepartments.GetFADepartmentByCode(.FALocateIn)
                    .MatRespIn = reader.GetString(fEmplCodeRespInINOrdinal)
                    .FAMatRespInEmployeeRow = BOS.Cache.Employees.GetEmployeeByCode(.MatRespIn)
                End If

                .Comment = reader.GetString(fCommentOrdinal)
                .Type = reader.GetString(fTypeOrdinal)
                .FATypeRow = BOS.Cache.FATypes.GetFATypeByCode(.Type)
                .Calc = reader.GetString(fCalcOrdinal)
                .CalcCaption = faCalculations.GetValueByKey(.Calc)

                ' A signed balance is split into In and Out: q = -150 gives CostRemIn 0 and
                ' CostRemOut 150, while q = 200 gives 200 and 0.
                Dim q As Decimal = reader.GetDecimal(fBalSumOrdinal)
                If q < 0 Then
                    .CostRemIn = 0
                    .CostRemOut = Math.Abs(q)
                Else
                    .CostRemIn = q
                    .CostRemOut = 0
                End If

                q = reader.GetDecimal(fDepSumOrdinal)
                ' Leaving before Rows.Add drops an AMT line whose depreciation sum is zero, so its
                ' balance sum never enters the running totals in AfterFillRows.
                If .Oper = "AMT" AndAlso q = 0 Then
                    Exit Sub
                End If

                ' Depreciation is split the same way as the balance: a negative sum goes to
                ' DeprRemOut as its absolute value, otherwise it goes to DeprRemIn.
                If q < 0 Then
                    .DeprRemIn = 0
                    .DeprRemOut = Math.Abs(q)
                Else
                    .DeprRemIn = q
                    .DeprRemOut = 0
                End If

                Rows.Add(row)

            End With
        End Sub

        ''' <summary>
        ''' Fills the opening balances (CostRemS and DeprRemS) of every row by carrying running
        ''' totals through Rows. The totals are reset and seeded from the database whenever the
        ''' inventory number changes.
        ''' </summary>
        Protected Overrides Sub AfterFillRows(ByVal callback As Core.RowProcessedCallback)
            ' A start of -1 means a first row with any other id triggers the database query.
            Dim prevInvNumID As Integer = -1

            ' One parameterised command is reused for every inventory number; only the parameter
            ' values change between runs.
            Using cmd_rem_s As New SqlClient.SqlCommand
                With cmd_rem_s
                    .Connection = BOS.Connection
                    .CommandTimeout = BOS.ReportQueryTimeout
                    ' Sums the earlier movements of one inventory number: operations dated on or
                    ' before the first report row's date that also have a smaller operation id.
                    ' SUM over no rows yields NULL.
                    .CommandText = " SELECT SUM(AMT.fFINDEPSUM) AS fFINDEPSUM, SUM(AMT.fTAXDEPSUM) AS fTAXDEPSUM " &
                        ", SUM(CALC.fFINBALSUM) AS fFINBALSUM, SUM(CALC.fTAXBALSUM) AS fTAXBALSUM " &
                        " FROM FAOPERATIONS AS OPER" &
                        "         INNER JOIN FAAMTLIST AS AMT" &
                        "                 ON (OPER.fOPID = AMT.fOPID)" &
                        "    LEFT OUTER JOIN FACALCLIST AS CALC" &
                        "                 ON (CALC.fOPID = AMT.fOPID AND CALC.fINVNUMID = AMT.fINVNUMID) " &
                        " WHERE OPER.fDATE <= @StartDate AND OPER.fOPID < @OpID AND AMT.fINVNUMID = @InvNumID "
                    .Parameters.Add("@StartDate", SqlDbType.SmallDateTime)
                    .Parameters.Add("@OpID", SqlDbType.BigInt)
                    .Parameters.Add("@InvNumID", SqlDbType.Int)
                End With

                ' Running totals are kept separately for financial and tax, because the UNION
                ' interleaves rows of both calculations for the same inventory number.
                Dim prevFinRemS As Decimal
                Dim prevFinRemDepS As Decimal
                Dim prevTaxRemS As Decimal
                Dim prevTaxRemDepS As Decimal

                For Each row As DataRow In Rows

                    ' A new inventory number starts with zero totals, which are replaced by the
                    ' database sums when those exist.
                    If row.InvNumID <> prevInvNumID Then
                        prevInvNumID = row.InvNumID
                        prevFinRemS = 0
                        prevFinRemDepS = 0
                        prevTaxRemS = 0
                        prevTaxRemDepS = 0
                        With cmd_rem_s
                            .Parameters("@StartDate").Value = row.Date
                            .Parameters("@OpID").Value = row.OpID
                            .Parameters("@InvNumID").Value = prevInvNumID
                            Using reader As SqlClient.SqlDataReader = .ExecuteReader
                                If reader.Read Then
                                    ' Only fFINBALSUM is tested for NULL. When it has a value the
                                    ' other three sums are read too; otherwise all four totals
                                    ' stay 0.
                                    If Not reader.IsDBNull(reader.GetOrdinal("fFINBALSUM")) Then
                                        prevFinRemS = reader.GetDecimal(reader.GetOrdinal("fFINBALSUM"))
                                        prevFinRemDepS = reader.GetDecimal(reader.GetOrdinal("fFINDEPSUM"))
                                        prevTaxRemS = reader.GetDecimal(reader.GetOrdinal("fTAXBALSUM"))
                                        prevTaxRemDepS = reader.GetDecimal(reader.GetOrdinal("fTAXDEPSUM"))
                                    End If
                                End If
                            End Using
                        End With
                    End If
                    ' A row's opening balance is the running total for its calculation before this
                    ' row's movement.
                    If row.Calc = "1" Then
                        row.CostRemS = prevFinRemS
                        row.DeprRemS = prevFinRemDepS
                    ElseIf row.Calc = "2" Then
                        row.CostRemS = prevTaxRemS
                        row.DeprRemS = prevTaxRemDepS
                    End If
                    ' The running total then advances by In minus Out, which equals the signed
                    ' sum. For example, an opening of 1000 with CostRemIn 200 gives 1200 for the
                    ' next row of that calculation. Rows with any other Calc neither read nor
                    ' change the totals.
                    If row.Calc = "1" Then
                        prevFinRemS = row.CostRemS + row.CostRemIn - row.CostRemOut
                        prevFinRemDepS = row.DeprRemS + row.DeprRemIn - row.DeprRemOut

                    ElseIf row.Calc = "2" Then
                        prevTaxRemS = row.CostRemS + row.CostRemIn - row.CostRemOut
                        prevTaxRemDepS = row.DeprRemS + row.DeprRemIn - row.DeprRemOut

                    End If
                Next

            End Using
        End Sub

    End Class

End Namespace
