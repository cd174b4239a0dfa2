' Reads payroll entries from the WENTRIES table into WEntriesRow objects for reports, adding the
' linked document's user, the employee's code, name and extension body, and the fee-hold caption
' through left joins; it also rewrites the amount of a 911/951 entry pair. The overridden hooks
' work as a chain: MakeSQLCommand or MakeUpdatedSQLCommand builds the query, BeforeFillRows caches
' column ordinals, ProcessDataReaderRow builds one row per record from those ordinals, and
' AfterFillRows filters and enriches the finished list. The Extended flag must stay the same
' across these steps, because it decides both which ordinals are cached and which columns are
' read. The three lookup providers are loaded in the constructor so that stored codes can be
' turned into values while rows are read.
Imports System.Data.SqlClient
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.DirectoriesInner
Imports QuataVik.Core
Imports QuataVik.Core.Reports
Imports QuataVik.Core.MetaData
Imports QuataVik.Accountant.BusinessObjects.Reports
Namespace Reports
    ''' <summary>
    ''' Data provider for WEntriesRow keyed by WEntriesRowKey (entry date, employee id, fee-hold
    ''' code); Edit adds a direct UPDATE path beside the base class's own update handling.
    ''' </summary>
    Public Class WEntriesDataProvider
        Inherits UpdatableDataProviderBase(Of WEntriesRow, BusinessObjectsServer)

#Region " Private variables. "
        ''' <summary>
        ''' Column positions in the current reader, filled by BeforeFillRows and used by
        ''' ProcessDataReaderRow. The extended ones are only assigned when Extended is True, so
        ''' reading them with Extended off would use the default 0.
        ''' </summary>
        Private fEntryDateOrdinal As Integer
        Private fFactDateOrdinal As Integer
        Private fDepartmentOrdinal As Integer
        Private fEmployeeCodeOrdinal As Integer
        Private fEmplIdOrdinal As Integer
        Private fEmployeeNameOrdinal As Integer
        Private fFeeHoldCaptionOrdinal As Integer
        Private fFeeHoldCodeOrdinal As Integer
        Private fAccOrdinal As Integer
        Private fAccCorrOrdinal As Integer
        Private fSummaROrdinal As Integer
        Private fSummaOrdinal As Integer
        Private fSummaIncTaxOrdinal As Integer
        Private fSummaMandPensOrdinal As Integer
        Private fSummaStampFeeOrdinal As Integer
        Private fBaseOrdinal As Integer
        Private fOPISNOrdinal As Integer
        Private fGenDaysOrdinal As Integer
        Private fDaysOrdinal As Integer
        Private fPaidByOrdinal As Integer
        Private fGenHoursOrdinal As Integer
        Private fHoursOrdinal As Integer
        Private fFHTypeOrdinal As Integer
        Private fTabCodeOrdinal As Integer
        Private fCoeffOrdinal As Integer
        Private fFHVarrsOrdinal As Integer
        Private fFHIncomeTaxOrdinal As Integer
        Private fFHCalcDueOrdinal As Integer
        Private fFHTradeUnionOrdinal As Integer
        Private fFHIncomeTypeOrdinal As Integer
        Private fFHReducedIncomeOrdinal As Integer
        Private fFHMandPensOrdinal As Integer
        Private fFHEmployerPensOrdinal As Integer
        Private fFHAverageWagesOrdinal As Integer
        Private fEmplRezidentOrdinal As Integer
        Private fEmplIncomeTaxOrdinal As Integer
        Private fFHEmployeeSocialOrdinal As Integer
        Private fFHEmployerSocialOrdinal As Integer
        Private fEmplEmployeeSocialOrdinal As Integer
        Private fEmplEmployerSocialOrdinal As Integer
        Private fEmplParticipationOrdinal As Integer
        Private fEmplEmployerPercentOrdinal As Integer
        Private fEmplEmployerSummOrdinal As Integer
        Private fPartIDOrdinal As Integer
        Private fPartIDCorOrdinal As Integer
        Private fAnGroup1Ordinal As Integer
        Private fAnGroup2Ordinal As Integer
        Private fUserIDOrdinal As Integer
        Private fBodyOrdinal As Integer
        ''' <summary>
        ''' The date filter is applied only when both StartDate and EndDate have values; if either
        ''' is Nothing the query has no date condition at all. Both bounds are inclusive because the
        ''' query uses BETWEEN.
        ''' </summary>
        Public Property StartDate As Date?
        Public Property EndDate As Date?

        ''' <summary>
        ''' A value of -1 turns the employee filter off. Any other value, including the Integer
        ''' default 0, adds W.fEMPLID = value, so callers must set -1 explicitly to get every
        ''' employee.
        ''' </summary>
        Public Property EmployeeID As Integer
        Public Property Department As String = ""
        Public Property FeeHold As String = ""
        ''' <summary>
        ''' When True, the pay-calculation flags, days and hours, lookup-based values and partner
        ''' ids are read, and partners are resolved after the fill. The SELECT returns these columns
        ''' either way.
        ''' </summary>
        Public Property Extended As Boolean = False
        ''' <summary>
        ''' Guid.Empty means no document filter; any other value restricts rows to entries whose
        ''' fOPISN equals it.
        ''' </summary>
        Public Property DocISN As Guid = Guid.Empty
        ''' <summary>
        ''' Lookup providers that translate stored codes into values for PaidBy, FHIncomeType and
        ''' FHAverageWages. They are executed once in the constructor and reused for every row.
        ''' </summary>
        Private mAvgWagesMode As FeeHoldAverageWageModeDataProvider
        Private mWGIncomeTypes As IncomeTypesDataProvider
        Private mWGPaidByTypes As PaidByTypesDataProvider
        ''' <summary>
        ''' True whenever a selection list was passed to the constructor, even an empty one; the
        ''' list itself is only consulted in AfterFillRows, after the SQL has already returned all
        ''' matching employees.
        ''' </summary>
        Private IsForSelectedEmployees As Boolean = False
        Private ListOfSelectedEmployeesID As List(Of Integer)
#End Region

        ''' <summary>
        ''' Sets up the row schema, extending WEntriesRow with XML columns from the "Employee"
        ''' document extension definition, mapped onto the Body field. It then loads the three
        ''' lookup providers before any rows are read, because ProcessDataReaderRow calls
        ''' GetValueByKey on them.
        ''' </summary>
        Public Sub New(ByVal BOS As BusinessObjectsServer, Optional ByVal SelectedRows As List(Of Integer) = Nothing)

            MyBase.New(BOS)
            Schema = New ExtendableRowSchema(GetType(WEntriesRow))
            Schema.AddXMLColumns(BOS.MetaDataInfo.GetDocumentExtensionDefinition("Employee"), "Body", "")
            ' RepeatableRead is handed to the base class through LockMode. The WITH(#Lock#)
            ' markers in the query text are literal tokens that this class never replaces itself.
            LockMode = LockReplacmentMode.RepeatableRead
            ListOfSelectedEmployeesID = SelectedRows
            IsForSelectedEmployees = SelectedRows IsNot Nothing
            mAvgWagesMode = BOS.Data.GetFeeHoldAverageWageModeDataProviderInnerDir()
            mAvgWagesMode.Execute(Nothing)

            mWGIncomeTypes = BOS.Data.GetIncomeTypesDataProviderInnerDir()
            mWGIncomeTypes.Execute(Nothing)

            mWGPaidByTypes = BOS.Data.GetPaidByTypesDataProviderInnerDir()
            mWGPaidByTypes.Execute(Nothing)
        End Sub

        ''' <summary>
        ''' Full-list query: applies the date, document, fee-hold, employee and department filters
        ''' from the public properties, ordered by fFACTDATE.
        ''' </summary>
        Protected Overrides Function MakeSQLCommand() As System.Data.SqlClient.SqlCommand
            Return InnerMakeUpdatedSQLCommand()
        End Function


        ''' <summary>
        ''' Single-row query for the given WEntriesRowKey; the filter properties are ignored in this
        ''' case.
        ''' </summary>
        Protected Overrides Function MakeUpdatedSQLCommand(ByVal Key As Object) As System.Data.SqlClient.SqlCommand
            Return InnerMakeUpdatedSQLCommand(Key)
        End Function

        Private Function InnerMakeUpdatedSQLCommand(Optional ByVal Key As Object = Nothing) As System.Data.SqlClient.SqlCommand
            Dim result As New System.Data.SqlClient.SqlCommand()

            With result


                .CommandTimeout = BOS.ReportQueryTimeout
                .Connection = BOS.Connection
                ' Every column used by either reading mode is always selected. The left joins keep
                ' an entry even if its document, employee or fee-hold row is missing, which is why
                ' EMPLNAME, fEMPLCODE and FeeHoldfCAPTION are null-checked later. fUSERID falls
                ' back to -1 and fBODY to an empty string when nothing is joined.
                .CommandText = " SELECT W.fDATE, W.fFACTDATE, W.fEMPLID as fEMPLID, W.fDEPARTMENT " _
                            & ", E.fEMPLCODE as fEMPLCODE, E.fCAPTION AS EMPLNAME, W.fFEEHOLD AS fFEEHOLD " _
                            & ", IsNull(E.fBODY, '') AS fBODY " _
                            & ", WF.fCAPTION AS FeeHoldfCAPTION, W.fACC AS fACC, W.fACCCORR AS fACCCORR " _
                            & ", W.fSUMMR AS fSUMMR, W.fSUMM, W.fINCTAXSUMM, W.fSUMMMANDPENS, W.fSUMMSTAMPFEE, W.fPAIDBY " _
                            & ", W.fBASE AS fBASE, W.fOPISN as fOPISN, W.fGENDAYS, W.fGENHOURS, W.fDAYS, W.fHOURS " _
                            & ", W.fFHTYPE AS fFHTYPE, W.fTABCODE AS fTABCODE, W.fCOEFF AS fCOEFF " _
                            & ", W.fFHVARRS, W.fFHINCOMETAX, W.fFHCALCDUE, W.fFHTRADEUNIONDUES " _
                            & ", W.fFHINCOMETYPE, W.fFHREDUCEDINCOME, W.fFHAVERAGEWAGES, W.fEMPLSTAMPFEE " _
                            & ", W.fEMPLREZIDENT, W.fEMPLINCOMETAX, W.fEMPLREDUCEPENSION, W.fFHMANDPENS, W.fFHEMPLPENS " _
                            & ", W.fEMPLPARTICIPATION, W.fEMPLEMPLOYERPERC, W.fEMPLEMPLOYERSUMM " _
                            & ", W.fFHEMPLOYEESOCIAL, W.fFHEMPLOYERSOCIAL, W.fEMPLEMPLOYEESOCIAL, fEMPLEMPLOYERSOCIAL " _
                            & ", W.fPARTID , W.fPARTIDCOR, W.fANALYTIC1, W.fANALYTIC2 " _
                            & ", IsNull(D.fUSERID, -1) AS fUSERID  " _
                            & " FROM WENTRIES AS W WITH(#Lock#)   " _
                            & " LEFT OUTER JOIN DOCUMENTS AS D WITH(#Lock#) " _
                            & "                ON (W.fOPISN = D.fISN)   " _
                            & " LEFT OUTER JOIN EMPLOYEES AS E WITH(#Lock#) " _
                            & "                ON (W.fEMPLID = E.fEMPLID)   " _
                            & " LEFT OUTER JOIN WFEESHOLDS AS WF WITH(#Lock#) " _
                            & "                ON (W.fFEEHOLD = WF.fCODE) "

                If Key IsNot Nothing Then
                    Dim TypedKey As WEntriesRowKey = DirectCast(Key, WEntriesRowKey)
                    .CommandText += " WHERE W.fDATE = @Date " _
                                & " AND W.fEMPLID = @EmplID AND W.fFEEHOLD = @FeeHold "

                    .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = TypedKey.EntryDate
                    .Parameters.Add("@EmplID", SqlDbType.Int).Value = TypedKey.EmplID
                    ' Fee-hold codes are fixed three-character values, for example "911".
                    .Parameters.Add("@FeeHold", SqlDbType.NChar, 3).Value = TypedKey.FeeHoldCode
                Else
                    If Me.StartDate.HasValue AndAlso Me.EndDate.HasValue Then
                        .CommandText += " WHERE W.fDATE BETWEEN @StartDate AND @EndDate "

                        .Parameters.Add("@StartDate", SqlDbType.SmallDateTime).Value = StartDate
                        .Parameters.Add("@EndDate", SqlDbType.SmallDateTime).Value = EndDate
                    Else
                        ' A constant true condition, so each optional filter below can always be
                        ' appended with AND whether or not a date range was added.
                        .CommandText += " WHERE 1 = 1 "
                    End If

                    If (DocISN <> Guid.Empty) Then
                        .CommandText += " AND W.fOPISN = @OpISN "

                        .Parameters.Add("@OpISN", SqlDbType.UniqueIdentifier).Value = DocISN
                    End If

                    ' An empty or whitespace-only FeeHold or Department means no filter on that
                    ' column. The default for both is "".
                    If Not String.IsNullOrWhiteSpace(FeeHold) Then
                        .CommandText += " AND W.fFEEHOLD = @FeeHold "

                        .Parameters.Add("@FeeHold", SqlDbType.NChar, 3).Value = FeeHold
                    End If

                    If EmployeeID <> -1 Then
                        .CommandText += " AND W.fEMPLID = @EmplID "

                        .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmployeeID
                    End If

                    If Not String.IsNullOrWhiteSpace(Department) Then
                        .CommandText += " AND W.fDEPARTMENT = @Department "

                        .Parameters.Add("@Department", SqlDbType.NChar, 3).Value = Department
                    End If

                    .CommandText += " ORDER BY W.fFACTDATE "

                End If
            End With

            Return result
        End Function

        ''' <summary>
        ''' Looks up each column position once per reader so the per-row code can use ordinal
        ''' access. The names must match the aliases in the SELECT, for example EMPLNAME and
        ''' FeeHoldfCAPTION; a mismatch makes GetOrdinal throw before any row is read.
        ''' </summary>
        Protected Overrides Sub BeforeFillRows(ByVal reader As System.Data.SqlClient.SqlDataReader)

            With reader
                fEntryDateOrdinal = .GetOrdinal("fDATE")
                fFactDateOrdinal = .GetOrdinal("fFACTDATE")
                fDepartmentOrdinal = .GetOrdinal("fDEPARTMENT")
                fEmployeeCodeOrdinal = .GetOrdinal("fEMPLCODE")
                fEmplIdOrdinal = .GetOrdinal("fEMPLID")
                fEmployeeNameOrdinal = .GetOrdinal("EMPLNAME")
                fFeeHoldCaptionOrdinal = .GetOrdinal("FeeHoldfCAPTION")
                fFeeHoldCodeOrdinal = .GetOrdinal("fFEEHOLD")
                fAccOrdinal = .GetOrdinal("fACC")
                fAccCorrOrdinal = .GetOrdinal("fACCCORR")
                fAnGroup1Ordinal = .GetOrdinal("fANALYTIC1")
                fAnGroup2Ordinal = .GetOrdinal("fANALYTIC2")
                fSummaROrdinal = .GetOrdinal("fSUMMR")
                fSummaOrdinal = .GetOrdinal("fSUMM")
                fSummaIncTaxOrdinal = .GetOrdinal("fINCTAXSUMM")
                fSummaMandPensOrdinal = .GetOrdinal("fSUMMMANDPENS")
                fSummaStampFeeOrdinal = .GetOrdinal("fSUMMSTAMPFEE")
                fBaseOrdinal = .GetOrdinal("fBASE")
                fOPISNOrdinal = .GetOrdinal("fOPISN")
                If Extended Then
                    fPaidByOrdinal = .GetOrdinal("fPAIDBY")
                    fGenDaysOrdinal = .GetOrdinal("fGENDAYS")
                    fGenHoursOrdinal = .GetOrdinal("fGENHOURS")
                    fHoursOrdinal = .GetOrdinal("fHOURS")
                    fFHTypeOrdinal = .GetOrdinal("fFHTYPE")
                    fTabCodeOrdinal = .GetOrdinal("fTABCODE")
                    fCoeffOrdinal = .GetOrdinal("fCOEFF")
                    fDaysOrdinal = .GetOrdinal("fDAYS")
                    fFHVarrsOrdinal = .GetOrdinal("fFHVARRS")
                    fFHIncomeTaxOrdinal = .GetOrdinal("fFHINCOMETAX")
                    fFHCalcDueOrdinal = .GetOrdinal("fFHCALCDUE")
                    fFHTradeUnionOrdinal = .GetOrdinal("fFHTRADEUNIONDUES")
                    fFHIncomeTypeOrdinal = .GetOrdinal("fFHINCOMETYPE")
                    fFHReducedIncomeOrdinal = .GetOrdinal("fFHREDUCEDINCOME")
                    fFHMandPensOrdinal = .GetOrdinal("fFHMANDPENS")
                    fFHEmployerPensOrdinal = .GetOrdinal("fFHEMPLPENS")
                    fFHAverageWagesOrdinal = .GetOrdinal("fFHAVERAGEWAGES")
                    fEmplRezidentOrdinal = .GetOrdinal("fEMPLREZIDENT")
                    fEmplIncomeTaxOrdinal = .GetOrdinal("fEMPLINCOMETAX")
                    fFHEmployeeSocialOrdinal = .GetOrdinal("fFHEMPLOYEESOCIAL")
                    fFHEmployerSocialOrdinal = .GetOrdinal("fFHEMPLOYERSOCIAL")
                    fEmplEmployeeSocialOrdinal = .GetOrdinal("fEMPLEMPLOYEESOCIAL")
                    fEmplEmployerSocialOrdinal = .GetOrdinal("fEMPLEMPLOYERSOCIAL")
                    fEmplParticipationOrdinal = .GetOrdinal("fEMPLPARTICIPATION")
                    fEmplEmployerPercentOrdinal = .GetOrdinal("fEMPLEMPLOYERPERC")
                    fEmplEmployerSummOrdinal = .GetOrdinal("fEMPLEMPLOYERSUMM")
                    fPartIDOrdinal = .GetOrdinal("fPARTID")
                    fPartIDCorOrdinal = .GetOrdinal("fPARTIDCOR")

                End If
                fUserIDOrdinal = .GetOrdinal("fUSERID")
                fBodyOrdinal = .GetOrdinal("fBODY")
            End With
        End Sub

        ''' <summary>
        ''' Walks the rows from last to first, so that removing a row never shifts an index that has
        ''' not been visited yet. Kept rows get partner codes and names and their Entries result;
        ''' dropped rows get neither.
        ''' </summary>
        Protected Overrides Sub AfterFillRows(ByVal callback As RowProcessedCallback)
            Dim i As Integer

            For i = Rows.Count - 1 To 0 Step -1
                Dim row As WEntriesRow = Rows(i)

                Dim RowIsDropped As Boolean = False

                ' With a selection list, only rows whose EmplID is in the list are kept, and an empty
                ' list drops every row. Without a list (Nothing), every row is kept.
                If Me.IsForSelectedEmployees Then
                    RowIsDropped = True
                    ' Linear search of the selection list for each row. With 500 rows and 200
                    ' selected ids, this makes up to 100,000 comparisons.
                    For Each EmplID As Integer In Me.ListOfSelectedEmployeesID
                        If EmplID = row.EmplID Then
                            RowIsDropped = False
                            Exit For
                        End If
                    Next
                End If

                If RowIsDropped Then
                    Rows.Remove(row)
                Else
                    If Me.Extended Then
                        ' -1 marks an entry with no partner. PartnerID and PartnerIDCor are only
                        ' read when Extended is True, which is why this lookup sits inside the
                        ' same check. A partner not found in the cache leaves the code and name
                        ' fields untouched.
                        If row.PartnerID <> -1 Then

                            Dim Partner As PartnersCacheRow = BOS.Cache.Partners.GetPartnerByID(row.PartnerID, True)
                            If Partner IsNot Nothing Then
                                row.PartnerCode = Partner.PartCode
                                row.PartnerName = Partner.Caption
                            End If
                        End If

                        If row.PartnerIDCor <> -1 Then
                            Dim Partner As PartnersCacheRow = BOS.Cache.Partners.GetPartnerByID(row.PartnerIDCor, True)
                            If Partner IsNot Nothing Then
                                row.PartnerCodeCor = Partner.PartCode
                                row.PartnerNameCor = Partner.Caption
                            End If
                        End If
                    End If
                    ' Runs for every kept row regardless of Extended, passing the entry's base
                    ' ISN.
                    row.Entries = BOS.CS.CheckEntriesByISN(row.Base)
                End If

            Next
        End Sub

        ''' <summary>
        ''' Builds one WEntriesRow per record and hands it to AddRow. Columns read with GetString,
        ''' GetDecimal, GetGuid or GetBoolean without an IsDBNull check are assumed never to be
        ''' NULL; a NULL there throws and stops the fill. Only the three joined text columns are
        ''' guarded.
        ''' </summary>
        Protected Overrides Sub ProcessDataReaderRow(ByVal reader As System.Data.SqlClient.SqlDataReader)
            Dim Row As New WEntriesRow(Me.Schema)
            With Row
                .EntryDate = reader.GetDateTime(fEntryDateOrdinal)
                ' Year comes from the entry date, not from FactDate. For example, EntryDate
                ' 2019-03-01 gives Year 2019 and Month "03".
                .Year = Year(.EntryDate)
                ' This takes the two-digit month of the date, whatever the current culture.
                .Month = .EntryDate.ToString("MM")
                .FactDate = reader.GetDateTime(fFactDateOrdinal)

                .EmplID = reader.GetInt32(fEmplIdOrdinal)
                If Not reader.IsDBNull(fEmployeeCodeOrdinal) Then
                    .EmployeeCode = reader.GetString(fEmployeeCodeOrdinal)
                End If
                If Not reader.IsDBNull(fEmployeeNameOrdinal) Then
                    .EmployeeName = reader.GetString(fEmployeeNameOrdinal)
                End If

                .Department = reader.GetString(fDepartmentOrdinal)

                .FeeHoldCode = reader.GetString(fFeeHoldCodeOrdinal)
                If Not reader.IsDBNull(fFeeHoldCaptionOrdinal) Then
                    .FeeHoldName = reader.GetString(fFeeHoldCaptionOrdinal)
                End If

                .AccDb = reader.GetString(fAccOrdinal)
                .AccCr = reader.GetString(fAccCorrOrdinal)

                .AnGroup1 = reader.GetString(fAnGroup1Ordinal)
                .AnGroup2 = reader.GetString(fAnGroup2Ordinal)

                .SummaR = reader.GetDecimal(fSummaROrdinal)
                .Summ = reader.GetDecimal(fSummaOrdinal)
                .SummIncTax = reader.GetDecimal(fSummaIncTaxOrdinal)
                .SummMandPens = reader.GetDecimal(fSummaMandPensOrdinal)
                .SummStampFee = reader.GetDecimal(fSummaStampFeeOrdinal)

                .Base = reader.GetGuid(fBaseOrdinal)
                .OPISN = reader.GetGuid(fOPISNOrdinal)
                If Extended Then
                    .GenDays = reader.GetDecimal(fGenDaysOrdinal)
                    .GenHours = reader.GetDecimal(fGenHoursOrdinal)
                    .Days = reader.GetDecimal(fDaysOrdinal)
                    .Hours = reader.GetDecimal(fHoursOrdinal)
                    .FHType = reader.GetString(fFHTypeOrdinal)
                    .TabCode = reader.GetString(fTabCodeOrdinal)
                    .Coeff = reader.GetDecimal(fCoeffOrdinal)
                    ' The stored code is translated through the lookup loaded in the constructor.
                    ' The row receives whatever GetValueByKey returns for that code, including for
                    ' codes the lookup does not contain.
                    .PaidBy = mWGPaidByTypes.GetValueByKey(reader.GetString(fPaidByOrdinal))
                    .FHVarrs = reader.GetBoolean(fFHVarrsOrdinal)
                    .FHIncomeTax = reader.GetBoolean(fFHIncomeTaxOrdinal)
                    .FHMandPens = reader.GetBoolean(fFHMandPensOrdinal)
                    .FHEmployerPens = reader.GetBoolean(fFHEmployerPensOrdinal)
                    .FHCalcDue = reader.GetBoolean(fFHCalcDueOrdinal)
                    .FHTradeunionDues = reader.GetBoolean(fFHTradeUnionOrdinal)
                    .FHIncomeType = mWGIncomeTypes.GetValueByKey(reader.GetString(fFHIncomeTypeOrdinal))
                    .FHReducedIncome = reader.GetBoolean(fFHReducedIncomeOrdinal)
                    .FHAverageWages = mAvgWagesMode.GetValueByKey(reader.GetString(fFHAverageWagesOrdinal))
                    .EmplRezidence = reader.GetBoolean(fEmplRezidentOrdinal)
                    .EmplIncomeTax = reader.GetBoolean(fEmplIncomeTaxOrdinal)
                    .FHEmployeeSocial = reader.GetBoolean(fFHEmployeeSocialOrdinal)
                    .FHEmployerSocial = reader.GetBoolean(fFHEmployerSocialOrdinal)
                    .EmplEmployeeSocial = reader.GetBoolean(fEmplEmployeeSocialOrdinal)
                    .EmplEmployerSocial = reader.GetBoolean(fEmplEmployerSocialOrdinal)
                    .EmplParticipation = reader.GetString(fEmplParticipationOrdinal)
                    .EmplEmployerPercent = reader.GetDecimal(fEmplEmployerPercentOrdinal)
                    .EmplEmployerSumma = reader.GetDecimal(fEmplEmployerSummOrdinal)
                    .PartnerID = reader.GetInt32(fPartIDOrdinal)
                    .PartnerIDCor = reader.GetInt32(fPartIDCorOrdinal)
                End If

                ' fUSERID is read as a 16-bit value. -1 is the fallback the query produces when no
                ' document matches fOPISN, and in that case UserName is left unset. A user id
                ' missing from the cache gives an empty name.
                .UserID = reader.GetInt16(fUserIDOrdinal)
                If .UserID <> -1 Then
                    Dim user As QuataVik.Core.Directories.UsersRow = BOS.Cache.Users.Item(.UserID)
                    .UserName = If(user Is Nothing, "", user.Name)
                End If

                ' Never NULL here because the query replaces a missing employee body with an empty
                ' string. The extension columns added to the schema in the constructor are mapped
                ' from this text.
                .Body = reader.GetString(fBodyOrdinal)

            End With
            AddRow(Row)
        End Sub

        ''' <summary>
        ''' Sets the fSUMMR of a 911 entry to Summa and moves the difference onto the 951 entry for
        ''' the same date and employee, so the sum of the two amounts stays the same. Only the 911
        ''' code takes this path. EmployeeCode is used only in the error message.
        ''' </summary>
        Public Sub Edit(ByVal EntryKey As WEntriesRowKey, ByVal Summa As Decimal, ByVal EmployeeCode As String)

            Using command As New SqlCommand
                With command
                    .Connection = BOS.Connection
                    Dim UpdateSQLCommand As String = "UPDATE WENTRIES" _
                               & " SET fSUMMR = @Summa" _
                               & " WHERE  fDATE = @Date AND fEMPLID = @EmplID AND fFEEHOLD = @FeeHold "
                    ' The caller runs Edit inside BOS.BeginTrans, so the locks the SELECT takes
                    ' hold the pair until it commits.
                    Dim SelectSQLCommand As String = "SELECT fSUMMR FROM WENTRIES WITH(UPDLOCK, HOLDLOCK) " _
                              & "WHERE fDATE = @Date AND fEMPLID = @EmplID AND fFEEHOLD = @FeeHold"
                    ' @Date and @EmplID stay fixed for all four statements; only @FeeHold is
                    ' switched between 951 and 911, and @Summa is added just before the first
                    ' UPDATE.
                    .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = EntryKey.EntryDate
                    .Parameters.Add("@EmplID", SqlDbType.Int).Value = EntryKey.EmplID
                    If EntryKey.FeeHoldCode = "911" Then 'пересчитываем оплата обусл. прекращ. раб. договора от 951 шифра
                        .Parameters.Add("@FeeHold", SqlDbType.NChar, 3).Value = "951"
                        .CommandText = SelectSQLCommand
                        Dim Summa951 As Decimal
                        ' Each reader is closed by its Using block before the next ExecuteReader
                        ' or ExecuteNonQuery on the same command. A 951 entry is required: if it
                        ' is missing, an ASException is thrown with the year, month and employee
                        ' code, before anything is written.
                        Using reader951 As SqlDataReader = .ExecuteReader()
                            If Not reader951.Read() Then
                                Throw New ASException(String.Format(Resources.Resources.ExistPayment, Year(EntryKey.EntryDate), Month(EntryKey.EntryDate), EmployeeCode))
                            Else
                                Summa951 = reader951.Item("fSUMMR")
                            End If
                        End Using
                        .Parameters("@FeeHold").Value = "911"
                        Dim Diff As Decimal
                        ' If no 911 entry exists, Diff stays 0. The UPDATE of 911 then changes
                        ' nothing, and 951 is rewritten with its current value.
                        Using reader911 As SqlDataReader = .ExecuteReader
                            If reader911.Read() Then
                                Diff = Summa - reader911.Item("fSUMMR")
                            End If
                        End Using
                        .CommandText = UpdateSQLCommand
                        .Parameters.Add("@Summa", SqlDbType.Money).Value = Summa
                        .ExecuteNonQuery()
                        .Parameters("@FeeHold").Value = "951"
                        ' Worked example: Summa 120, current 911 amount 100, current 951 amount
                        ' 500 gives Diff 20. Then 911 is set to 120 and 951 to 500 - 20 = 480,
                        ' keeping the total at 600.
                        .Parameters("@Summa").Value = Summa951 - Diff
                        .ExecuteNonQuery()
                    End If
                End With
            End Using
        End Sub
    End Class

    ''' <summary>
    ''' Identifies one entry by entry date, employee id and three-character fee-hold code. These are
    ''' the same three columns matched in the single-row query and in Edit.
    ''' </summary>
    Public Class WEntriesRowKey
        Public Property EntryDate As DateTime
        Public Property EmplID As Integer
        Public Property FeeHoldCode As String

    End Class
End Namespace
