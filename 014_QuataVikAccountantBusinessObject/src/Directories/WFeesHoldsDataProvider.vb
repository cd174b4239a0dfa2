' Loads, adds, edits, renames and deletes rows of the WFEESHOLDS fee/hold directory, which the
' base data provider fills row by row from a SqlDataReader. The constructor stores the filter
' settings and loads the income-type lookup once. InnerMakeUpdatedSQLCommand then builds the
' SELECT from those settings, either for a full load or for one code. BeforeFillRows caches the
' column ordinals before ProcessDataReaderRow turns each record into a WFeesHoldsRow. The write
' methods validate in the business layer first, then call stored procedures. Edit, Delete and
' EditOnlyWFeeHoldCode pass back the 8-byte TS stamp read into each row, and a zero @RowCount from
' the procedure is reported as a concurrent change.
Imports System.Data.SqlClient
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.DirectoriesInner

Namespace Directories

    Public Class WFeesHoldsDataProvider
        Inherits UpdatableDataProviderBase(Of WFeesHoldsRow, BusinessObjectsServer)

        ''' <summary>
        ''' Column positions from the current reader. BeforeFillRows sets them and
        ''' ProcessDataReaderRow reads them, so they are valid only for the reader that was passed
        ''' to BeforeFillRows.
        ''' </summary>
        Private fCodeOrdinal, fCaptionOrdinal, fTabCodeOrdinal, fCoeffOrdinal, fVarRsOrdinal As Integer
        Private fIncomeTaxOrdinal, fIncomeTypeOrdinal, fReducedIncomeOrdinal, fTradeUnionDuesOrdinal, fCalcDueOrdinal As Integer
        Private fMandatoryPensionOrdinal, fEmployerPensionOrdinal, fAverageWagesCodeOrdinal, fAccCodeOrdinal As Integer
        Private fEmployeeSocialOrdinal, fEmployerSocialOrdinal, fFeeHoldTypeOrdinal, fTSOrdinal As Integer
        ''' <summary>
        ''' Fee/hold type filter applied on a full load: "1", "2" and "9" select that fTYPE only,
        ''' "3" selects every type except "9", and any other value adds no type condition.
        ''' </summary>
        Private sFeesHoldsDirectoryType As String
        ''' <summary>
        ''' When True, a full load keeps only rows with an empty fTABCODE. It is ignored when a
        ''' single key is requested.
        ''' </summary>
        Private bTabel As Boolean
        ''' <summary>
        ''' When False, code '948' is excluded from every query, including single-key queries.
        ''' </summary>
        Private bShow948 As Boolean
        ''' <summary>
        ''' Income-type lookup, executed once in the constructor and then used by
        ''' ProcessDataReaderRow to resolve each row's income type from its code.
        ''' </summary>
        Private mIncomeTypes As IncomeTypesDataProvider

        '**********************************************************************
        ' Purpose:	 initialises instance of the class
        ' Inputs:	BOS - BusinessObjectsServer
        '			DirectoryType - String
        '			WithoutTabelFeeHold - Boolean
        'Results:	
        '**********************************************************************
        Friend Sub New(ByVal BOS As BusinessObjectsServer, ByVal DirectoryType As String, _
        ByVal WithoutTabelFeeHold As Boolean, Optional ByVal bShow948Code As Boolean = False)
            MyBase.New(BOS)

            sFeesHoldsDirectoryType = DirectoryType
            bTabel = WithoutTabelFeeHold
            bShow948 = bShow948Code

            ' The lookup is filled here, before any rows are read, because ProcessDataReaderRow
            ' queries it for every record and does not execute it itself.
            mIncomeTypes = BOS.Data.GetIncomeTypesDataProviderInnerDir
            mIncomeTypes.Execute()

        End Sub

        '**********************************************************************
        ' Purpose:	makes the SQL command which fills the dataprovider
        ' Inputs:	
        ' Outputs:	ready-to-execute SqlCommand
        ' Results:	
        '**********************************************************************
        Protected Overrides Function MakeSQLCommand() As SqlCommand

            ' A full load is the key-less form of the shared builder, so it gets the type and
            ' tab-code filters and ORDER BY fCODE.
            Return InnerMakeUpdatedSQLCommand()

        End Function

        '**********************************************************************
        ' Purpose:	makes a SqlCommand which is used to fill the WFEESHOLDS and WTABELS grid without a condition
        ' Inputs:   
        ' Outputs:	ready-to-execute SqlCommand
        ' Results:	
        '**********************************************************************
        Protected Overrides Function MakeUpdatedSQLCommand(ByVal Key As Object) As System.Data.SqlClient.SqlCommand

            ' Reloads one row by its code. The key is passed on as the @CODE value.
            Return InnerMakeUpdatedSQLCommand(Key)

        End Function

        '**********************************************************************
        ' Purpose:	makes a SqlCommand which is used to fill the WFEESHOLDS and WTABELS grid without a condition
        ' Inputs:   
        ' Outputs:	ready-to-execute SqlCommand
        ' Results:	
        '**********************************************************************
        Private Function InnerMakeUpdatedSQLCommand(Optional ByVal Key As Object = Nothing) As System.Data.SqlClient.SqlCommand

            ' bFlag records whether a WHERE has already been written, so each later condition is
            ' joined with AND instead of starting a second WHERE.
            Dim bFlag As Boolean = False
            Dim Command As New SqlCommand

            With Command

                .Connection = BOS.Connection
                .CommandText = " SELECT fCODE, fCAPTION, fTYPE, fVARRS, fTABCODE, fINCOMETYPE  " & _
                               ", fCALCDUE,  fCOEFF, fINCOMETAX "

                ' Only these columns are selected. BeforeFillRows asks the reader for exactly
                ' these names, so any column added here or removed here must also change there.
                .CommandText &= ", fACCCODE, fEMPLOYEESOCIAL, fEMPLOYERSOCIAL, fTS  FROM WFEESHOLDS "


                ' The '948' exclusion comes first because it applies both to single-key reloads
                ' and to full loads.
                If Not bShow948 Then
                    .CommandText &= " WHERE fCODE <> '948' "
                    bFlag = True
                End If


                ' With a key, only the code condition is added, with no tab-code, type or ORDER BY
                ' clauses. For example, with bShow948 False the key '948' yields WHERE fCODE <>
                ' '948' AND fCODE = @CODE, which returns no rows.
                If Not Key Is Nothing Then
                    .CommandText &= If(bFlag, " AND ", " WHERE ") & " fCODE = @CODE "
                    .Parameters.Add("@CODE", SqlDbType.NChar, 3).Value = CType(Key, String)
                    bFlag = True
                Else
                    If bTabel Then

                        ' fTABCODE is compared with an empty string, so rows whose tab code is
                        ' blank are the ones kept.
                        .CommandText &= If(bFlag, " AND ", " WHERE ") & " fTABCODE = '' "
                        bFlag = True

                    End If


                    ' Example for a full load with bShow948 False, bTabel True and type "2": WHERE
                    ' fCODE <> '948' AND fTABCODE = '' AND fTYPE = @Type ORDER BY fCODE.
                    If sFeesHoldsDirectoryType.Inlist("1", "2", "9") Then

                        .CommandText &= If(bFlag, " AND ", " WHERE ") & " fTYPE = @Type "
                        .Parameters.Add("@Type", SqlDbType.Char, 1).Value = sFeesHoldsDirectoryType
                        If sFeesHoldsDirectoryType = "9" Then
                            ' For type "9" the helper's condition on fCODE for the list "- 946
                            ' 947" is concatenated directly after the type filter. No AND or WHERE
                            ' is added here for it.
                            .CommandText &= StringExtension.CreateListCondition("- 946 947", "fCODE", " ", True)
                        End If

                        bFlag = True

                    ElseIf sFeesHoldsDirectoryType = "3" Then
                        ' Type "3" uses a literal condition and adds no parameter.
                        .CommandText &= If(bFlag, " AND ", " WHERE ") & " fTYPE <> '9' "
                        bFlag = True
                    End If


                    ' ORDER BY is only added on the key-less branch. A keyed reload returns at
                    ' most the matching code and needs no ordering.
                    .CommandText &= " ORDER BY fCODE "

                End If

            End With

            Return Command

        End Function

        '----------------------------------------------------------------------------------------------------------
        Protected Overrides Sub BeforeFillRows(ByVal reader As System.Data.SqlClient.SqlDataReader)
            ' Ordinals are resolved once per reader instead of once per record. The names must
            ' match the aliases in the SELECT, or GetOrdinal throws.
            With reader
                fCodeOrdinal = .GetOrdinal("fCODE")
                fCaptionOrdinal = .GetOrdinal("fCAPTION")
                fTabCodeOrdinal = .GetOrdinal("fTABCODE")
                fCoeffOrdinal = .GetOrdinal("fCOEFF")
                fVarRsOrdinal = .GetOrdinal("fVARRS")
                fIncomeTaxOrdinal = .GetOrdinal("fINCOMETAX")
                fIncomeTypeOrdinal = .GetOrdinal("fINCOMETYPE")
                fCalcDueOrdinal = .GetOrdinal("fCALCDUE")
                fEmployeeSocialOrdinal = .GetOrdinal("fEMPLOYEESOCIAL")
                fEmployerSocialOrdinal = .GetOrdinal("fEMPLOYERSOCIAL")
                fAccCodeOrdinal = .GetOrdinal("fACCCODE")

                fFeeHoldTypeOrdinal = .GetOrdinal("fTYPE")

                fTSOrdinal = .GetOrdinal("fTS")
            End With
        End Sub

        ''' <summary>
        ''' Called once per record after BeforeFillRows. It maps the cached ordinals to a new
        ''' WFeesHoldsRow and hands it to the base class through AddRow.
        ''' </summary>
        Protected Overrides Sub ProcessDataReaderRow(ByVal reader As System.Data.SqlClient.SqlDataReader)

            Dim Row As New WFeesHoldsRow
            With Row
                ' The typed getters assume these columns are never NULL; a NULL in any of them
                ' makes the reader throw.
                .Code = reader.GetString(fCodeOrdinal)
                .Caption = reader.GetString(fCaptionOrdinal)
                .TabCode = reader.GetString(fTabCodeOrdinal)
                .Coeff = reader.GetDecimal(fCoeffOrdinal)
                .VarRs = reader.GetBoolean(fVarRsOrdinal)
                .IncomeTax = reader.GetBoolean(fIncomeTaxOrdinal)
                .IncomeTypeCode = reader.GetString(fIncomeTypeOrdinal)
                ' The caption comes from the lookup loaded in the constructor, keyed by the code
                ' read just above, so IncomeTypeCode must be set first.
                .IncomeType = mIncomeTypes.GetValueByKey(.IncomeTypeCode)
                .EmployeeSocial = reader.GetBoolean(fEmployeeSocialOrdinal)
                .EmployerSocial = reader.GetBoolean(fEmployerSocialOrdinal)
                .CalcDue = reader.GetBoolean(fCalcDueOrdinal)
                .AccCode = reader.GetString(fAccCodeOrdinal)
                .FeeHoldType = reader.GetString(fFeeHoldTypeOrdinal)

                ' Copies 8 bytes of fTS into the row's existing TS array, which must already be at
                ' least 8 bytes long. Callers send this stamp back to Edit, Delete or
                ' EditOnlyWFeeHoldCode.
                reader.GetBytes(fTSOrdinal, 0, .TS, 0, 8)
            End With
            AddRow(Row)

        End Sub


        '**********************************************************************
        ' Purpose:	Adds a new Fee/Hold row in WFEESHOLDS table
        ' Inputs:	Code, Caption, Type, TabCode, Coeff, IncomeType,
        '			Varrs, IncomeTax, ReducedIncome, CalcDue, TradeUnionDues, MandatoryPension, EmployerPension,
        '           EmployeeSocial, EmployerSocial - Boolean, AverageWages - String, AccCode - String
        ' Outputs:	
        ' Results:	Exception is thrown if the directory row already exists
        '**********************************************************************
        Public Sub Add(ByVal Code As String, ByVal Caption As String, ByVal Type As String, _
        ByVal TabCode As String, ByVal Coeff As Decimal, ByVal IncomeType As String, _
        ByVal Varrs As Boolean, ByVal IncomeTax As Boolean, ByVal ReducedIncome As Boolean, _
        ByVal CalcDue As Boolean, ByVal TradeUnionDues As Boolean, _
        ByVal MandatoryPension As Boolean, ByVal EmployerPension As Boolean, _
        ByVal EmployeeSocial As Boolean, _
        ByVal EmployerSocial As Boolean, ByVal AverageWages As String, ByVal AccCode As String, ByVal IncludeInActualHoursCalc As Boolean)

            ' Every text input is passed through RemoveIllegalChars before validation, so the
            ' checks below and the stored procedure both see the cleaned values.
            Code = SettingsHelper.RemoveIllegalChars(Code)
            Caption = SettingsHelper.RemoveIllegalChars(Caption)
            Type = SettingsHelper.RemoveIllegalChars(Type)
            TabCode = SettingsHelper.RemoveIllegalChars(TabCode)
            IncomeType = SettingsHelper.RemoveIllegalChars(IncomeType)
            AverageWages = SettingsHelper.RemoveIllegalChars(AverageWages)
            AccCode = SettingsHelper.RemoveIllegalChars(AccCode)

            ' Type "1" goes through the full fee flag rules, and those rules include the code
            ' check. Type "2" only gets the code check. Any other type skips both.
            If Type.Trim() = "1" Then

                ValidateFees(Code, Varrs, IncomeTax, ReducedIncome, CalcDue, _
                             TradeUnionDues, MandatoryPension, EmployerPension)

            ElseIf Type.Trim() = "2" Then

                BOS.CS.ValidateNonSystemWFeesHoldCode(Code)
            End If

            '-------------------------------------------------------------------------------
            'Check for existance in the dictionaries.
            If Not String.IsNullOrWhiteSpace(TabCode) Then
                ' Tab codes are compared after TrimEnd on both sides, so padding from the
                ' fixed-width column does not cause a false mismatch. The query counts matches,
                ' and zero matches is an error.
                If (From Row In BOS.Data.GetWTabelsDataProvider(True).Execute() Where Row.Code.TrimEnd() = TabCode.TrimEnd()).Select(Function(Row) Row.Month1).Count = 0 Then

                    Throw New ASException(String.Format(Resources.Resources.ValueDoesNotExistInTheListWithName,
                                                        Resources.Resources.FeesHoldsTabCode, TabCode, Resources.Resources.Tabels), "TabCode")
                End If
            End If

            ' Unlike the tab code, the income-type and average-wage codes are compared exactly,
            ' with no trimming.
            If Not String.IsNullOrWhiteSpace(IncomeType) Then
                If (From row In BOS.Data.GetIncomeTypesDataProviderInnerDir().Execute() Where row.fCode = IncomeType).Select(Function(row) row.fCaption).Count = 0 Then
                    Throw New ASException(String.Format(Resources.Resources.ValueDoesNotExistInTheListWithName, _
                                                        Resources.Resources.WgIncomeType, IncomeType, Resources.Resources.WgIncomeTypes), "IncomeType")
                End If
            End If

            If Not String.IsNullOrWhiteSpace(AverageWages) Then
                If (From row In BOS.Data.GetFeeHoldAverageWageModeDataProviderInnerDir().Execute() Where row.fCode = AverageWages).Select(Function(row) row.fCaption).Count = 0 Then
                    Throw New ASException(String.Format(Resources.Resources.ValueDoesNotExistInTheListWithName,
                                                        Resources.Resources.FeesHoldsAverageWages, AverageWages, Resources.Resources.HoldsAverageWages), "AverageWages")
                End If
            End If

            '-----------------------------------------------------------------
            'Check for account existance and correctness

            If Not String.IsNullOrWhiteSpace(AccCode) Then
                ' Runs only when an account code is given. Each message below is chosen by the
                ' fee/hold type, and "1" messages also include the expense-account text.
                Dim AccountInfo As Directories.AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(AccCode, True)

                If AccountInfo Is Nothing Then
                    Select Case Type.Trim()
                        Case "1" 'Fee
                            Throw New ASException(String.Format(Resources.Resources.FeeAccNotExist, Code.Trim(), Resources.Resources.ExpAcc, AccCode.Trim()))
                        Case "2" 'Hold
                            Throw New ASException(String.Format(Resources.Resources.HoldAccNotExist, Code.Trim(), AccCode.Trim()))
                        Case Else 'System Holds
                            Throw New ASException(String.Format(Resources.Resources.SysFeeHoldAccNotExist, Code.Trim(), AccCode.Trim()))
                    End Select
                End If

                ' Reached only when the account exists. An account that is not a leaf is rejected,
                ' with a message that again depends on the type.
                If Not AccountInfo.Leaf Then
                    Select Case Type.Trim()
                        Case "1"
                            Throw New ASException(String.Format(Resources.Resources.IncorrectAccInFeeHold, Code.Trim(), Resources.Resources.ExpAcc, AccCode.Trim()))
                        Case "2"
                            Throw New ASException(String.Format(Resources.Resources.HoldAccIsIncorrect, Code.Trim(), AccCode.Trim()))
                        Case Else
                            Throw New ASException(String.Format(Resources.Resources.SysFeeHoldAccIsIncorrect, Code.Trim(), AccCode.Trim()))
                    End Select
                End If
            End If
            '-------------------------------------------------------------------------------

            Using Command As New SqlCommand

                With Command
                    .Connection = BOS.Connection
                    ' The insert runs in asp_addWFeesHold. Parameter sizes here (code 3, tab code
                    ' 2, account 12) set the maximum length sent to the procedure.
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_addWFeesHold"

                    .Parameters.Add("@CODE", SqlDbType.NChar, 3).Value = Code
                    .Parameters.Add("@CAPTION", SqlDbType.NVarChar, 50).Value = Caption
                    .Parameters.Add("@TYPE", SqlDbType.Char, 1).Value = Type
                    .Parameters.Add("@TABCODE", SqlDbType.NChar, 2).Value = TabCode
                    .Parameters.Add("@COEFF", SqlDbType.SmallMoney).Value = Coeff
                    .Parameters.Add("@VARRS", SqlDbType.Bit).Value = Varrs
                    .Parameters.Add("@INCOMETAX", SqlDbType.Bit).Value = IncomeTax
                    .Parameters.Add("@CALCDUE", SqlDbType.Bit).Value = CalcDue
                    .Parameters.Add("@TRADEUNIONDUES", SqlDbType.Bit).Value = TradeUnionDues

                    .Parameters.Add("@INCOMETYPE", SqlDbType.Char, 1).Value = IncomeType

                    .Parameters.Add("@REDUCEDINCOME", SqlDbType.Bit).Value = ReducedIncome
                    .Parameters.Add("@MANDATORYPENSION", SqlDbType.Bit).Value = MandatoryPension
                    .Parameters.Add("@EMPLOYERPENSION", SqlDbType.Bit).Value = EmployerPension

                    .Parameters.Add("@EMPLOYEESOCIAL", SqlDbType.Bit).Value = EmployeeSocial
                    .Parameters.Add("@EMPLOYERSOCIAL", SqlDbType.Bit).Value = EmployerSocial

                    .Parameters.Add("@AVERAGEWAGES", SqlDbType.Char, 1).Value = AverageWages

                    .Parameters.Add("@ACCCODE", SqlDbType.NVarChar, 12).Value = AccCode

                    .Parameters.Add("@ISINACTUALHOURSCALC", SqlDbType.Bit).Value = IncludeInActualHoursCalc
                    .Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output

                    .ExecuteNonQuery()

                    ' A @Status of 2 from the procedure means the code is already present. It
                    ' becomes the duplicate-code message; other status values are not examined
                    ' here.
                    If CType(.Parameters.Item("@Status").Value, Integer) = 2 Then
                        Throw New ASException(String.Format(QuataVik.Core.Resources.RowWithCodeAlreadyExists, Code, Resources.Resources.Fee & "/" & Resources.Resources.Hold))

                    End If
                End With

            End Using

        End Sub

        '**********************************************************************
        ' Purpose:	Edits an existing Fee/Hold row in WFEESHOLDS table
        ' Inputs:	Code, Caption, Type, TabCode, Coeff, IncomeType, 
        '			Varrs, IncomeTax, ReducedIncome, CalcDue, TradeUnionDues, MandatoryPension, EmployerPension,
        '           EmployeeSocial, EmployerSocial - Boolean, AverageWages - String, AccCode - String
        ' Outputs:	
        ' Results:	Exception is thrown if the directory row doesn't exist
        '**********************************************************************
        Public Sub Edit(ByVal Code As String, ByVal Caption As String, ByVal Type As String, _
        ByVal TabCode As String, ByVal Coeff As Decimal, ByVal IncomeType As String, _
        ByVal Varrs As Boolean, ByVal IncomeTax As Boolean, ByVal ReducedIncome As Boolean, _
        ByVal CalcDue As Boolean, ByVal TradeUnionDues As Boolean, _
        ByVal MandatoryPension As Boolean, ByVal EmployerPension As Boolean, _
        ByVal EmployeeSocial As Boolean, _
        ByVal EmployerSocial As Boolean, ByVal AverageWages As String, ByVal AccCode As String, ByVal IncludeInActualHoursCalc As Boolean, ByVal TS() As Byte)

            ' Only type "1" is validated before an edit. The lookup and account checks done in Add
            ' are not repeated here.
            If Type.Trim() = "1" Then

                ValidateFees(Code, Varrs, IncomeTax, ReducedIncome, CalcDue, _
                             TradeUnionDues, MandatoryPension, EmployerPension)

            End If

            Using Command As New SqlCommand

                With Command
                    .Connection = BOS.Connection
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_editWFeesHold"

                    .Parameters.Add("@CODE", SqlDbType.NChar, 3).Value = Code
                    .Parameters.Add("@CAPTION", SqlDbType.NVarChar, 50).Value = Caption
                    .Parameters.Add("@TYPE", SqlDbType.Char, 1).Value = Type
                    .Parameters.Add("@TABCODE", SqlDbType.NChar, 2).Value = TabCode
                    .Parameters.Add("@COEFF", SqlDbType.SmallMoney).Value = Coeff
                    .Parameters.Add("@VARRS", SqlDbType.Bit).Value = Varrs
                    .Parameters.Add("@INCOMETAX", SqlDbType.Bit).Value = IncomeTax
                    .Parameters.Add("@CALCDUE", SqlDbType.Bit).Value = CalcDue
                    .Parameters.Add("@TRADEUNIONDUES", SqlDbType.Bit).Value = TradeUnionDues

                    .Parameters.Add("@INCOMETYPE", SqlDbType.Char, 1).Value = IncomeType

                    .Parameters.Add("@REDUCEDINCOME", SqlDbType.Bit).Value = ReducedIncome
                    .Parameters.Add("@MANDATORYPENSION", SqlDbType.Bit).Value = MandatoryPension
                    .Parameters.Add("@EMPLOYERPENSION", SqlDbType.Bit).Value = EmployerPension

                    .Parameters.Add("@EMPLOYEESOCIAL", SqlDbType.Bit).Value = EmployeeSocial
                    .Parameters.Add("@EMPLOYERSOCIAL", SqlDbType.Bit).Value = EmployerSocial

                    .Parameters.Add("@AVERAGEWAGES", SqlDbType.Char, 1).Value = AverageWages

                    .Parameters.Add("@ACCCODE", SqlDbType.NVarChar, 12).Value = AccCode
                    .Parameters.Add("@ISINACTUALHOURSCALC", SqlDbType.Bit).Value = IncludeInActualHoursCalc
                    ' The TS read when the row was loaded. The procedure compares it with the
                    ' stored stamp.
                    .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS

                    .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output

                    .ExecuteNonQuery()

                    ' A @RowCount of 0 means no row matched both the code and the stamp. It is
                    ' reported as the row having changed since it was read.
                    If CType(.Parameters.Item("@RowCount").Value, Integer) = 0 Then
                        Throw New ASException(QuataVik.Core.Resources.RowChangedWhenEdited)
                    End If
                End With

            End Using

            ' After fee 941 is saved, fees 942 and 943 receive the same account code. Each is
            ' updated with a separate plain UPDATE that has no stamp check.
            If Code.Trim() = "941" Then 'when Fee = 941, then Fees 942 and 943 have same fACCCODE as that of Fee 941
                UpdateFeeHoldAccCode("942", AccCode)
                UpdateFeeHoldAccCode("943", AccCode)
            End If

        End Sub

        '**********************************************************************
        ' Purpose:	Deletes an existing Fee/Hold row in WFEESHOLDS table
        ' Inputs:	Code - String
        ' Outputs:	
        ' Results:	Exception is thrown if the directory row doesn't exist
        '**********************************************************************
        Public Sub Delete(ByVal Code As String, ByVal Type As String, ByVal TS() As Byte)

            ' Deletion is refused before any database change when orders or entries still
            ' reference the code.
            ValidateDelete(Code, Type)

            Using Command As New SqlCommand

                With Command
                    .Connection = BOS.Connection
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_deleteWFeesHold"

                    .Parameters.Add("@CODE", SqlDbType.NChar, 3).Value = Code
                    .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS
                    .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output

                    .ExecuteNonQuery()

                    ' As in Edit, zero affected rows means the stamp no longer matched or the row
                    ' is gone.
                    If CType(.Parameters.Item("@RowCount").Value, Integer) = 0 Then
                        Throw New ASException(QuataVik.Core.Resources.RowChangedWhenDeleted)
                    End If
                End With

            End Using

        End Sub

        Public Sub ValidateDelete(ByVal Code As String, ByVal Type As String)

            Dim message As String = ""

            ' Only Type "1" selects the fees message. Every other value, including padded or empty
            ' ones, gets the holds message.
            If Type = "1" Then
                message = Resources.Resources.ExistsFees
            Else
                message = Resources.Resources.ExistsHolds
            End If

            Using Command As New SqlCommand
                With Command
                    .Connection = BOS.Connection
                    .CommandText = " IF EXISTS(SELECT * FROM WORDERS " & _
                                   " WHERE fFEEHOLD = @Code) " & _
                                   " SELECT 1 ELSE SELECT 0 "

                    .Parameters.Add("@Code", SqlDbType.NChar, 3).Value = Code

                    ' The query always returns exactly one value, 1 or 0, so the conversion never
                    ' sees an empty result.
                    If CType(.ExecuteScalar(), Short) > 0 Then

                        Throw New ASException(message)

                    End If

                    .CommandText = " IF EXISTS(SELECT * FROM WENTRIES " & _
                                   " WHERE fFEEHOLD = @Code) " & _
                                   " SELECT 1 ELSE SELECT 0 "

                    If CType(.ExecuteScalar(), Short) > 0 Then

                        Throw New ASException(message)

                    End If
                End With
            End Using

        End Sub

        ''' <summary>
        ''' Checks the fee flag rules in a fixed order and throws the message of the first rule
        ''' broken. The code itself is checked first, through ValidateNonSystemWFeesHoldCode.
        ''' </summary>
        Private Sub ValidateFees(ByVal Code As String, ByVal Varrs As Boolean, ByVal IncomeTax As Boolean, ByVal ReducedIncome As Boolean, ByVal CalcDue As Boolean, _
                ByVal TradeUnionDues As Boolean, ByVal MandatoryPension As Boolean, ByVal EmployerPension As Boolean)

            BOS.CS.ValidateNonSystemWFeesHoldCode(Code)
            ' A reduced income is allowed only together with income tax.
            If IncomeTax = False Then
                If ReducedIncome = True Then
                    Throw New ASException(Resources.Resources.ValidIncomeTaxAndReducedIncome)

                End If
            End If
            ' Varrs and CalcDue cannot both be set.
            If Varrs = True Then
                If CalcDue = True Then
                    Throw New ASException(Resources.Resources.ValidFeesCheckboxes)
                End If
            End If

            ' Varrs needs income tax or trade-union dues. For example, Varrs True with IncomeTax
            ' and TradeUnionDues both False throws here, once the earlier rules have passed.
            If Varrs = True AndAlso IncomeTax = False AndAlso TradeUnionDues = False Then

                Throw New ASException(Resources.Resources.ValidFeesCheckBoxes2)
            End If

            ' CalcDue needs at least one of income tax, trade-union dues, mandatory pension or
            ' employer pension.
            If CalcDue = True AndAlso IncomeTax = False AndAlso TradeUnionDues = False AndAlso MandatoryPension = False AndAlso EmployerPension = False Then

                Throw New ASException(Resources.Resources.ValidFeesCheckBoxes1)
            End If

        End Sub

        ''' <summary>
        ''' Throws when any entry with this fee/hold code belongs to a document of type 52.
        ''' </summary>
        Public Sub ValidateTabCodeAddition(ByVal FeeCode As String)
            Using Command As New SqlCommand
                With Command
                    .Connection = BOS.Connection
                    .CommandText = " SELECT TOP(1) W.fFEEHOLD " & _
                                   " FROM WENTRIES AS W INNER JOIN DOCUMENTS AS D " & _
                                   "         ON W.fOPISN = D.fISN " & _
                                   " WHERE D.fDOCTYPE = 52" & _
                                   " AND W.fFEEHOLD = @FeeHold "

                    .Parameters.Add("@FeeHold", SqlDbType.NChar, 3).Value = FeeCode

                    ' With no matching entry, ExecuteScalar returns Nothing, which converts to 0,
                    ' so the check passes. A returned code is converted to a number and compared
                    ' with zero.
                    If CType(.ExecuteScalar(), Short) > 0 Then

                        Throw New ASException(Resources.Resources.AutoFeeExists)

                    End If
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Sets the average-wage mode on every entry with this fee/hold code. No other condition
        ''' limits the update, and no stamp is checked.
        ''' </summary>
        Public Sub UpdateWENTRIESforVacation(ByVal FeeHoldCode As String, ByVal AvgWagesMode As String)
            Using Command As New SqlCommand
                With Command
                    .Connection = BOS.Connection
                    .CommandText = " UPDATE WENTRIES " & _
                                   "SET fFHAVERAGEWAGES = @FHAvgWages " & _
                                   " WHERE fFEEHOLD = @FeeHold "

                    .Parameters.Add("@FHAvgWages", SqlDbType.Char, 1).Value = AvgWagesMode
                    .Parameters.Add("@FeeHold", SqlDbType.NChar, 3).Value = FeeHoldCode

                    .ExecuteNonQuery()

                End With
            End Using

        End Sub

        ''' <summary>
        ''' Used by Edit to propagate fee 941's account code. It updates by code only, without
        ''' stamp, validation or a row-count check.
        ''' </summary>
        Private Sub UpdateFeeHoldAccCode(ByVal FeeHoldCode As String, ByVal AccCode As String)
            Using Command As New SqlCommand
                With Command
                    .Connection = BOS.Connection
                    .CommandText = "UPDATE WFEESHOLDS SET fACCCODE = @AccCode WHERE fCODE = @Code "
                    .Parameters.Add("@Code", SqlDbType.NChar, 3).Value = FeeHoldCode
                    .Parameters.Add("@AccCode", SqlDbType.NVarChar, 12).Value = AccCode
                    .ExecuteNonQuery()

                End With
            End Using
        End Sub

        ''' <summary>
        ''' Changes only the code of a row. The old code must pass the same reference check as a
        ''' delete, so a code already used in orders or entries cannot be renamed.
        ''' </summary>
        Public Sub EditOnlyWFeeHoldCode(ByVal OldCode As String, ByVal NewCode As String, ByVal Type As String, ByVal TS() As Byte)

            ValidateDelete(OldCode, Type)

            Using Command As New SqlCommand

                With Command
                    .Connection = BOS.Connection
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_EditOnlyWFeeHoldCode"

                    .Parameters.Add("@OldCode", SqlDbType.NChar, 3).Value = OldCode
                    .Parameters.Add("@NewCode", SqlDbType.NChar, 3).Value = NewCode
                    .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS


                    .Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output
                    .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output

                    .ExecuteNonQuery()

                    ' A duplicate new code is checked before the row count, so a clash is reported
                    ' as a duplicate and not as a concurrent change.
                    If CType(.Parameters("@Status").Value, Integer) = 2 Then
                        Throw New ASException(String.Format(QuataVik.Core.Resources.RowWithCodeAlreadyExists, NewCode, Resources.Resources.Fee & "/" & Resources.Resources.Hold))
                    End If

                    ' Zero affected rows means the old code and stamp did not match a row. It uses
                    ' the same message as a failed Edit.
                    If CType(.Parameters("@RowCount").Value, Integer) = 0 Then
                        Throw New ASException(QuataVik.Core.Resources.RowChangedWhenEdited)
                    End If

                End With

            End Using

        End Sub

    End Class


End Namespace
