' Reads, adds, edits, renames and deletes department rows, each with a code, caption, employee and
' expense account. Reads use one SELECT joined to EMPLOYEES: BeforeFillRows caches the column
' ordinals, and ProcessDataReaderRow then uses them for each record. The IsShortLifeItems flag,
' set at construction, decides which stored account (fEXPACC or fEXPACCQW) a row exposes as ExpAcc
' and which one Add and Edit write. Writes call stored procedures, check their output status or
' row count, and then call UpdateTS on the department cache. Delete and code renames first run
' ValidateDelete's usage checks.
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports QuataVik.Core
Imports QuataVik.Core.DBCache
Imports QuataVik.Core.MetaData

Namespace Directories
    Public Class FADepartmentsDataProvider
        Inherits UpdatableDataProviderBase(Of FADepartmentsRow, BusinessObjectsServer)


        ''' <summary>
        ''' Column positions are resolved once per reader in BeforeFillRows, so ProcessDataReaderRow
        ''' reads by index instead of looking names up for every record.
        ''' </summary>
        Private fCodeOrdinal As Integer
        Private fCaptionOrdinal As Integer
        Private fEmplIDOrdinal As Integer
        Private fEmplCodeOrdinal As Integer
        Private fExpAccFAOrdinal As Integer
        Private fExpAccQWOrdinal As Integer
        Private fTSOrdinal As Integer

        ''' <summary>
        ''' Set once in the constructor. ProcessDataReaderRow, Add and Edit read it to pick the
        ''' fEXPACCQW column over fEXPACC.
        ''' </summary>
        Private IsShortLifeItems As Boolean

        Public Sub New(ByVal BOS As BusinessObjectsServer, Optional bShortLifeItems As Boolean = False)
            MyBase.New(BOS)
            IsShortLifeItems = bShortLifeItems
            MyBase.Schema = New ExtendableRowSchema(GetType(FADepartmentsRow))
        End Sub


        ''' <summary>
        ''' The full list is the same query with no key, which appends ORDER BY instead of a WHERE
        ''' filter.
        ''' </summary>
        Protected Overrides Function MakeSQLCommand() As SqlClient.SqlCommand
            Return InnerMakeUpdatedSQLCommand(Nothing)
        End Function

        Protected Overrides Function MakeUpdatedSQLCommand(ByVal key As Object) As SqlClient.SqlCommand
            Return InnerMakeUpdatedSQLCommand(key)
        End Function

        ''' <summary>
        ''' With a key, the query returns only the department whose code equals the key, sent as a
        ''' 3-character NChar parameter. Without a key, every department is returned, ordered by
        ''' code.
        ''' </summary>
        Private Function InnerMakeUpdatedSQLCommand(Optional Key As Object = Nothing) As SqlClient.SqlCommand
            Dim retVAl = New SqlClient.SqlCommand()
            With retVAl
                .Connection = BOS.Connection
                ' The LEFT JOIN keeps departments with no matching employee. IsNull turns their
                ' missing employee code into an empty string, so GetString in ProcessDataReaderRow
                ' does not meet a NULL in that column.
                .CommandText = _
                " SELECT FADEP.fCODE, FADEP.fCAPTION , IsNull(EMPL.fEMPLCODE, '') AS fEMPLCODE " & _
                " , FADEP.fEXPACC   " & _
                " , FADEP.fEXPACCQW " & _
                " , FADEP.fEMPLID, FADEP.fTS  " & _
                " FROM FADEPARTMENTS AS FADEP  " & _
                "  LEFT OUTER JOIN EMPLOYEES AS EMPL " & _
                "               ON (EMPL.fEMPLID = FADEP.fEMPLID) "
                If (Key IsNot Nothing) Then
                    .CommandText += " WHERE FADEP.fCODE = @code "
                    .Parameters.Add("@code", SqlDbType.NChar, 3).Value = CType(Key, String)
                Else
                    .CommandText += " ORDER BY FADEP.fCODE "
                End If
            End With
            Return retVAl
        End Function

        Protected Overrides Sub BeforeFillRows(ByVal reader As System.Data.SqlClient.SqlDataReader)
            With reader
                fCodeOrdinal = .GetOrdinal("fCODE")
                fCaptionOrdinal = .GetOrdinal("fCAPTION")
                fEmplIDOrdinal = .GetOrdinal("fEMPLID")
                fEmplCodeOrdinal = .GetOrdinal("fEMPLCODE")
                fExpAccFAOrdinal = .GetOrdinal("fEXPACC")
                fExpAccQWOrdinal = .GetOrdinal("fEXPACCQW")
                fTSOrdinal = .GetOrdinal("fTS")
            End With
        End Sub

        ''' <summary>
        ''' Builds one row per record. Both accounts are kept, and ExpAcc copies the one selected by
        ''' IsShortLifeItems. For example, with the flag set, a record with fEXPACC "" and fEXPACCQW
        ''' "2210" gives ExpAcc "2210".
        ''' </summary>
        Protected Overrides Sub ProcessDataReaderRow(ByVal reader As System.Data.SqlClient.SqlDataReader)
            Dim row As New FADepartmentsRow(MyBase.Schema)
            With row
                .Code = reader.GetString(fCodeOrdinal)
                .Caption = reader.GetString(fCaptionOrdinal)
                .EmplID = reader.GetInt32(fEmplIDOrdinal)
                .EmplCode = reader.GetString(fEmplCodeOrdinal)
                .ExpAccFA = reader.GetString(fExpAccFAOrdinal)
                .ExpAccQW = reader.GetString(fExpAccQWOrdinal)
                .ExpAcc = If(IsShortLifeItems, .ExpAccQW, .ExpAccFA)
                ' Copies the 8-byte row version into the row's preallocated TS array. Edit and
                ' Delete later send that value back as @TS.
                reader.GetBytes(fTSOrdinal, 0, .TS, 0, 8)
            End With
            MyBase.AddRow(row)
        End Sub

        Public Sub Add(ByVal Code As String, ByVal Caption As String, ByVal intEmplID As Integer, ByVal ExpAcc As String, Optional ByVal BothExpAccountAdd As Boolean = False, Optional ByVal ExpAccQW As String = "")
            Code = SettingsHelper.RemoveIllegalChars(Code)
            Caption = SettingsHelper.RemoveIllegalChars(Caption)
            ExpAcc = SettingsHelper.RemoveIllegalChars(ExpAcc)

            ' An empty or whitespace account skips the account checks, so a department can be
            ' added without an expense account.
            If Not String.IsNullOrWhiteSpace(ExpAcc) Then

                ' The account must exist in the accounts cache and be a leaf. Either failure
                ' raises an error tied to the field "ExpAcc".
                Dim lAccountsCacheRow As AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(ExpAcc, True)

                If lAccountsCacheRow Is Nothing Then
                    Throw New ASException(String.Format(BusinessObjects.Resources.Resources.FADepAccNotExist, Code.Trim(), ExpAcc.Trim()), "ExpAcc")
                End If

                ' Проверяем, является ли счет "лист".
                If Not lAccountsCacheRow.Leaf Then
                    Throw New ASException(String.Format(BusinessObjects.Resources.Resources.IncorrectAccInFADep, Code.Trim(), ExpAcc.Trim()), "ExpAcc")
                End If
            End If
            Using command As New SqlClient.SqlCommand()
                With command
                    .Connection = BOS.Connection
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_addFADepartment"
                    .Parameters.Add("@Code", SqlDbType.NChar, 3).Value = Code
                    .Parameters.Add("@Caption", SqlDbType.NVarChar, 50).Value = Caption
                    .Parameters.Add("@EmplID", SqlDbType.Int).Value = intEmplID
                    ' With BothExpAccountAdd, both accounts are written as given. Otherwise only
                    ' the account for the current mode is written and the other is sent empty. For
                    ' example, with IsShortLifeItems set, ExpAcc "2210" becomes @ExpAcc "" and
                    ' @ExpAccQW "2210".
                    If BothExpAccountAdd Then
                        .Parameters.Add("@ExpAcc", SqlDbType.NVarChar, 12).Value = ExpAcc
                        .Parameters.Add("@ExpAccQW", SqlDbType.NVarChar, 12).Value = ExpAccQW
                    ElseIf IsShortLifeItems Then
                        .Parameters.Add("@ExpAcc", SqlDbType.NVarChar, 12).Value = ""
                        .Parameters.Add("@ExpAccQW", SqlDbType.NVarChar, 12).Value = ExpAcc
                    Else
                        .Parameters.Add("@ExpAcc", SqlDbType.NVarChar, 12).Value = ExpAcc
                        .Parameters.Add("@ExpAccQW", SqlDbType.NVarChar, 12).Value = ""
                    End If
                    .Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output
                    .ExecuteNonQuery()
                    ' A status of 2 from the procedure means the code is already taken.
                    If CInt(.Parameters("@Status").Value) = 2 Then
                        Throw New ASException(String.Format(Core.Resources.RowWithCodeAlreadyExists, Code, Resources.Resources.FAStructDepartment))
                    End If
                End With
            End Using
            ' Reached only after the procedure succeeds, so a rejected insert leaves the cache
            ' timestamp untouched.
            BOS.Cache.FADepartments.UpdateTS()
        End Sub

        Public Sub Edit(ByVal Code As String, ByVal Caption As String, ByVal intEmplID As Integer, ByVal ExpAcc As String, ByVal TS As Byte())
            Caption = SettingsHelper.RemoveIllegalChars(Caption)
            ExpAcc = SettingsHelper.RemoveIllegalChars(ExpAcc)

            If Not String.IsNullOrWhiteSpace(ExpAcc) Then

                Dim lAccountsCacheRow As AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(ExpAcc, True)

                If lAccountsCacheRow Is Nothing Then
                    Throw New ASException(String.Format(BusinessObjects.Resources.Resources.FADepAccNotExist, Code.Trim(), ExpAcc.Trim()), "ExpAcc")
                End If

                If Not lAccountsCacheRow.Leaf Then
                    Throw New ASException(String.Format(BusinessObjects.Resources.Resources.IncorrectAccInFADep, Code.Trim(), ExpAcc.Trim()), "ExpAcc")
                End If
            End If
            Using command As New SqlClient.SqlCommand()
                With command
                    .Connection = BOS.Connection
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_editFADepartment"
                    .Parameters.Add("@Code", SqlDbType.NChar, 3).Value = Code
                    .Parameters.Add("@Caption", SqlDbType.NVarChar, 50).Value = Caption
                    .Parameters.Add("@EmplID", SqlDbType.Int).Value = intEmplID
                    .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = ExpAcc
                    .Parameters.Add("@bQW", SqlDbType.Bit).Value = IsShortLifeItems
                    ' TS is the version read with the row. A zero @RowCount means no row matched
                    ' that code and version, so the row was changed or removed after it was read.
                    .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS
                    .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                    .ExecuteNonQuery()
                    If CInt(.Parameters("@RowCount").Value) = 0 Then
                        Throw New ASException(Core.Resources.RowChangedWhenEdited)
                    End If
                End With
            End Using
            BOS.Cache.FADepartments.UpdateTS()
        End Sub

        ''' <summary>
        ''' Fails while the code is still used in FAOPERATIONS (as fDEPARTOUT or fDEPARTIN) or in
        ''' QWHI. isEdit only switches the message between the edit and delete wording.
        ''' </summary>
        Public Sub ValidateDelete(ByVal Code As String, Optional isEdit As Boolean = False)

            Using command As New SqlClient.SqlCommand()
                With command
                    .Connection = BOS.Connection
                    .CommandText = " IF EXISTS(SELECT * FROM FAOPERATIONS " & _
                    " WHERE fDEPARTOUT = @Code OR fDEPARTIN = @Code ) " & _
                    " SELECT 1 ELSE SELECT 0 "
                    .Parameters.Add("@Code", SqlDbType.NChar, 3).Value = Code
                    If CType(.ExecuteScalar(), Int16) > 0 Then
                        Throw If(isEdit, New ASException(String.Format(Resources.Resources.FACantEditFADepart, Code)),
                                                         New ASException(String.Format(Resources.Resources.FACantDeleteFADepart, Code)))
                    End If

                    ' The second check reuses the command, connection and @Code parameter; only
                    ' the query text changes.
                    .CommandText = " IF EXISTS(SELECT * FROM QWHI " & _
                    " WHERE fFADEPARTMENT = @Code) " & _
                    " SELECT 1 ELSE SELECT 0 "

                    If CType(.ExecuteScalar(), Int16) > 0 Then
                        Throw If(isEdit, New ASException(String.Format(Resources.Resources.FACantEditFADepart, Code)),
                                                         New ASException(String.Format(Resources.Resources.FACantDeleteFADepart, Code)))
                    End If
                End With
            End Using
        End Sub
        Public Sub Delete(ByVal Code As String, ByVal TS As Byte())
            ' The usage checks run first, so a department that is still referenced is refused
            ' before any delete is attempted.
            ValidateDelete(Code)
            Using command As New SqlClient.SqlCommand()
                With command
                    .Connection = BOS.Connection
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_deleteFADepartment"
                    .Parameters.Add("@Code", SqlDbType.NChar, 3).Value = Code
                    .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS
                    .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                    .ExecuteNonQuery()
                    If CInt(.Parameters("@RowCount").Value) = 0 Then
                        Throw New ASException(Core.Resources.RowChangedWhenDeleted)
                    End If
                End With
            End Using
            BOS.Cache.FADepartments.UpdateTS()
        End Sub

        Public Sub EditOnlyFADepartmentCode(ByVal OldCode As String, ByVal NewCode As String, ByVal TS As Byte())
            ' Passing True gives the can't-edit message, so a code still referenced in either
            ' table cannot be renamed.
            ValidateDelete(OldCode, True)
            Using command As New SqlClient.SqlCommand()
                With command
                    .Connection = BOS.Connection
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_EditOnlyFADepartmentCode"
                    .Parameters.Add("@OldCode", SqlDbType.NChar, 3).Value = OldCode
                    .Parameters.Add("@NewCode", SqlDbType.NChar, 3).Value = NewCode
                    .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS
                    .Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output
                    .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                    .ExecuteNonQuery()
                    ' The duplicate check comes first, so a taken new code is reported as a
                    ' duplicate even when @RowCount is also 0.
                    If CInt(.Parameters("@Status").Value) = 2 Then
                        Throw New ASException(String.Format(Core.Resources.RowWithCodeAlreadyExists, NewCode, Resources.Resources.FAStructDepartment))
                    End If
                    If CInt(.Parameters("@RowCount").Value) = 0 Then
                        Throw New ASException(Core.Resources.RowChangedWhenEdited)
                    End If
                End With
            End Using

            BOS.Cache.FADepartments.UpdateTS()
        End Sub
    End Class

End Namespace
