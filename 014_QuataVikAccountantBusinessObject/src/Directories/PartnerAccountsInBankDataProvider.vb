' Reads and writes a partner's bank settlement accounts. Loading builds one SELECT that joins
' accounts to partners. It is filtered by the partner id given to the constructor or, for a
' single-row refresh, by a row key. BeforeFillRows caches column ordinals that
' ProcessDataReaderRow then uses for every record, handing each built row to AddRow. Add, Edit and
' Delete call stored procedures on the BOS connection, turn status and row-count outputs into
' ASException, and end by updating the partners cache timestamp. When the account involved is
' flagged default, a follow-up procedure call updates the partner's default account.
Imports System.Data.SqlClient
Imports QuataVik.Core

Namespace Directories

	Public Class PartnerAccountsInBankDataProvider

		Inherits UpdatableDataProviderBase(Of PartnerAccountsInBankRow, BusinessObjectsServer)

        ''' <summary>
        ''' Column positions looked up once per reader in BeforeFillRows and reused by
        ''' ProcessDataReaderRow for each record, so they must be set before any row is read and
        ''' must follow any change to the SELECT column list.
        ''' </summary>
        Private fPartIDOrdinal As Integer
        Private fPartCodeOrdinal As Integer
        Private fPartCaptionOrdinal As Integer
        Private fAccountOrdinal As Integer
        Private fCaptionOrdinal As Integer
        Private fDefaultOrdinal As Integer
        Private fTSOrdinal As Integer

        ''' <summary>
        ''' Partner filter fixed at construction: -1 loads accounts of every partner, any other
        ''' value restricts loading to that partner's accounts.
        ''' </summary>
        Private MyintPartID As Integer

        Friend Sub New(ByVal BOS As BusinessObjectsServer, ByVal intPartID As Integer)
            MyBase.New(BOS)
            MyintPartID = intPartID
        End Sub

        Protected Overrides Function MakeSQLCommand() As SqlCommand
            Return InnerMakeUpdatedSQLCommand()
        End Function

        ''' <summary>
        ''' Single-row refresh: Key must be a PartnerAccountsInBankRowKey, or the CType in the
        ''' builder throws InvalidCastException.
        ''' </summary>
        Protected Overrides Function MakeUpdatedSQLCommand(ByVal Key As Object) As SqlCommand
            Return InnerMakeUpdatedSQLCommand(Key)
        End Function

        Private Function InnerMakeUpdatedSQLCommand(Optional ByVal Key As Object = Nothing) As SqlCommand
            Dim Cmd As New SqlCommand
            With Cmd
                .Connection = BOS.Connection
                .CommandText = " SELECT   ACCINBANK.fPARTID, PART.fPARTCODE, PART.fCAPTION AS fPARTCAPTION, ACCINBANK.fACCOUNT , ACCINBANK.fCAPTION, ACCINBANK.fDEFAULT, ACCINBANK.fTS " & _
                    " FROM PARTACCOUNTSINBANK AS ACCINBANK    INNER JOIN PARTNERS AS PART " & _
                    "           ON (PART.fPARTID = ACCINBANK.fPARTID) "
				If MyintPartID <> -1 Then
					.CommandText &= " WHERE ACCINBANK.fPARTID = @PartID "
					.Parameters.Add("@PartID", SqlDbType.Int).Value = MyintPartID

				End If
                If Not Key Is Nothing Then
                    Dim PartACC As PartnerAccountsInBankRow.PartnerAccountsInBankRowKey = CType(Key, PartnerAccountsInBankRow.PartnerAccountsInBankRowKey)
					' With no constructor filter the query has no WHERE yet, so the key supplies
					' both conditions and adds @PartID itself.
					If MyintPartID = -1 Then
						.CommandText &= " WHERE ACCINBANK.fPARTID = @PartID    AND ACCINBANK.fACCOUNT = @Account "
						.Parameters.Add("@PartID", SqlDbType.Int).Value = PartACC.PartID
					Else
						.CommandText &= " AND ACCINBANK.fACCOUNT = @Account "
						' @PartID already exists from the partner filter, so its value is
						' reassigned instead of the parameter being added again.
						.Parameters("@PartID").Value = PartACC.PartID
					End If
                    .Parameters.Add("@Account", SqlDbType.NVarChar, 22).Value = PartACC.SettlAccount
                End If
                ' Sorting fDEFAULT descending puts the default account (bit 1) first within each
                ' partner, then the rest by account number.
                .CommandText &= "  ORDER BY PART.fPARTCODE , ACCINBANK.fDEFAULT DESC , ACCINBANK.fACCOUNT ASC "
            End With
            Return Cmd
        End Function

        Protected Overrides Sub BeforeFillRows(ByVal reader As SqlDataReader)
            With reader
                fPartIDOrdinal = .GetOrdinal("fPARTID")
                fPartCodeOrdinal = .GetOrdinal("fPARTCODE")
                fPartCaptionOrdinal = .GetOrdinal("fPARTCAPTION")
                fAccountOrdinal = .GetOrdinal("fACCOUNT")
                fCaptionOrdinal = .GetOrdinal("fCAPTION")
                fDefaultOrdinal = .GetOrdinal("fDEFAULT")
                fTSOrdinal = .GetOrdinal("fTS")
            End With
        End Sub

        ''' <summary>
        ''' Maps one record by cached ordinal; GetString and GetBoolean throw on a database NULL, so
        ''' each of these columns is expected to hold a value.
        ''' </summary>
        Protected Overrides Sub ProcessDataReaderRow(ByVal reader As SqlDataReader)
            Dim row As New PartnerAccountsInBankRow
            With row
                .PartID = reader.GetInt32(fPartIDOrdinal)
                .PartCode = reader.GetString(fPartCodeOrdinal)
                .PartCaption = reader.GetString(fPartCaptionOrdinal)
                .SettlAccount = reader.GetString(fAccountOrdinal)
                .Caption = reader.GetString(fCaptionOrdinal)
                .IsDefault = reader.GetBoolean(fDefaultOrdinal)
                ' GetBytes copies the 8-byte timestamp into the row's existing TS array, which
                ' must already be allocated with at least 8 bytes; this is the value Edit and
                ' Delete later send as @TS.
                reader.GetBytes(fTSOrdinal, 0, .TS, 0, 8)
            End With
            AddRow(row)
        End Sub

        ''' <summary>
        ''' Inserts an account for a partner. Account and caption pass through RemoveIllegalChars
        ''' first, so the stored account may differ from the argument. Status 2 from the procedure
        ''' becomes a duplicate-code error naming the cleaned account.
        ''' </summary>
        Public Sub Add(ByVal intPartID As Integer, ByVal SettlAccount As String, ByVal Caption As String, ByVal IsDefault As Boolean)

            SettlAccount = SettingsHelper.RemoveIllegalChars(SettlAccount)
            Caption = SettingsHelper.RemoveIllegalChars(Caption)
            Using Cmd As New SqlCommand
                With Cmd
                    .Connection = BOS.Connection
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_addPartAccInBank"
                    With .Parameters
                        .Add("@PartID", SqlDbType.Int).Value = intPartID
                        .Add("@Account", SqlDbType.NVarChar, 22).Value = SettlAccount
                        .Add("@Caption", SqlDbType.NVarChar, 50).Value = Caption
                        .Add("@Default", SqlDbType.Bit).Value = IsDefault
                        .Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output
                    End With
                    .ExecuteNonQuery()
                    If CInt(.Parameters("@Status").Value) = 2 Then
                        Throw New ASException(String.Format(QuataVik.Core.Resources.RowWithCodeAlreadyExists, SettlAccount, QuataVik.Core.Resources.PartnerAccountInBank))
                    End If
                    If IsDefault Then
                        ' добавим признак основного счета
                        UpdateDefaultPartAccountNotDefault(intPartID, SettlAccount)
                    End If
                End With
            End Using
            ' Для синхронизации 
            BOS.Cache.Partners.UpdateTS()
        End Sub

        Public Sub Edit(ByVal intPartID As Integer, ByVal SettlAccount As String, ByVal OldSettlAccount As String, ByVal Caption As String, ByVal IsDefault As Boolean, ByVal TS() As Byte)

            Using Cmd As New SqlCommand
                With Cmd
                    .Connection = BOS.Connection
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_editPartAccInBank"
                    With .Parameters
                        .Add("@PartID", SqlDbType.Int).Value = intPartID
                        .Add("@Account", SqlDbType.NVarChar, 22).Value = SettlAccount
                        .Add("@OldAccount", SqlDbType.NVarChar, 22).Value = OldSettlAccount
                        .Add("@Caption", SqlDbType.NVarChar, 50).Value = Caption
                        .Add("@Default", SqlDbType.Bit).Value = IsDefault
                        .Add("@TS", SqlDbType.VarBinary, 8).Value = TS
                        .Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                        .Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output
                    End With
                    .ExecuteNonQuery()
                    If CInt(.Parameters("@Status").Value) = 2 Then
                        Throw New ASException(String.Format(QuataVik.Core.Resources.RowWithCodeAlreadyExists, SettlAccount, QuataVik.Core.Resources.PartnerAccountInBank))
                    End If
                    If CInt(.Parameters("@RowCount").Value) = 0 Then
                        Throw New ASException(QuataVik.Core.Resources.RowChangedWhenEdited)
                    End If
                    If IsDefault Then
                        ' добавим признак основного счета
                        UpdateDefaultPartAccountNotDefault(intPartID, SettlAccount)
                    End If
                End With
            End Using
            ' Для синхронизации 
            BOS.Cache.Partners.UpdateTS()
        End Sub

        ''' <summary>
        ''' A default account may be deleted only when it is the partner's last one: with 3 accounts
        ''' the count is 3 &gt; 1 and an error is raised, with 1 account deletion proceeds.
        ''' Non-default accounts are not checked.
        ''' </summary>
        Public Sub ValidateDelete(ByVal intPartID As Integer, ByVal IsDefault As Boolean)
            If IsDefault Then
                If BOS.CS.CountPartnerAccountsInBank(intPartID) > 1 Then
                    Throw New ASException(BusinessObjects.Resources.Resources.ValidDefaultAccInBankDelete)
                End If
            End If
        End Sub

        Public Sub Delete(ByVal intPartID As Integer, ByVal SettlAccount As String, ByVal IsDefault As Boolean, ByVal TS() As Byte)
            ValidateDelete(intPartID, IsDefault)
            Using Cmd As New SqlCommand
                With Cmd
                    .Connection = BOS.Connection
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_deletePartAccInBank"
                    .Parameters.Add("@PartID", SqlDbType.Int).Value = intPartID
                    .Parameters.Add("@Account", SqlDbType.NVarChar, 22).Value = SettlAccount
                    .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS
                    .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                    .ExecuteNonQuery()

                    ' Zero rows means the partner/account/timestamp combination matched nothing,
                    ' so the row changed or vanished since it was read.
                    If CInt(.Parameters("@RowCount").Value) = 0 Then
                        Throw New ASException(QuataVik.Core.Resources.RowChangedWhenDeleted)
                    End If
                    ' After the default account is deleted, the partner's default account is set
                    ' to an empty string. The command is reused, so @TS and @RowCount are cleared
                    ' first; otherwise they would also be sent to the second procedure.
                    If IsDefault Then
                        ' удаляем основной счет
                        .CommandText = "asp_editPartDefaultAccount"
                        .Parameters.Clear()
                        .Parameters.Add("@PartID", SqlDbType.Int).Value = intPartID
                        .Parameters.Add("@Account", SqlDbType.NVarChar, 22).Value = ""
                        .ExecuteNonQuery()

                    End If
                End With
            End Using
            ' Для синхронизации 
            BOS.Cache.Partners.UpdateTS()
        End Sub

        Private Sub UpdateDefaultPartAccountNotDefault(ByVal intPartID As Integer, ByVal SettlAccount As String)

            Using Cmd As New SqlCommand
                With Cmd
                    .Connection = BOS.Connection
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_setPartDefaultAccountNotDefault"
                    .Parameters.Add("@PartID", SqlDbType.Int).Value = intPartID
                    .Parameters.Add("@Account", SqlDbType.NVarChar, 22).Value = SettlAccount
                    .ExecuteNonQuery()

                    ' изменим признак основного счета в таблице партнеров
                    .CommandText = "asp_editPartDefaultAccount"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

    End Class
End Namespace
