' Maintains settlement accounts held in banks, each identified by an account number together with
' a currency. Reads come from BOS.Cache.AccountInBanks, filtered by the currency and banking mode
' given to the constructor; FillUpdatedRows reloads a single row by account and currency, and
' ReloadRequired compares a stored timestamp with the cache. Add validates its input against the
' currency and account caches before calling a stored procedure, while Edit and Delete pass the
' caller's TS for optimistic concurrency. When a saved row is flagged as default,
' UpdateDefaultAccountNotDefault then runs a second procedure. Every write that finishes without
' an exception calls UpdateTS on the cache.
Imports QuataVik.Core
Imports System.Data.SqlClient

Namespace Directories
Public Class AccountInBanksDataProvider
    Inherits UpdatableDataProviderBase(Of AccountInBanksRow, BusinessObjectsServer)
    ''' <summary>
    ''' Filters passed to the cache's GetList on every FillData; they are fixed at construction, and
    ''' both default to an empty string.
    ''' </summary>
    Private mCurrCode As String = ""
    Private mBankingMode As String = ""


    Friend Sub New(BOS As BusinessObjectsServer, Optional CurrCode As String = "",
                   Optional BankingMode As String = "")
        MyBase.new(BOS)
        mCurrCode = CurrCode
        mBankingMode = BankingMode
    End Sub

    Public Overrides ReadOnly Property IsSSQLBased As Boolean
        Get
            Return False
        End Get
    End Property


    ''' <summary>
    ''' Adds every row the cache returns for the two filters and passes the cache timestamp back
    ''' through TS for later ReloadRequired checks.
    ''' </summary>
    Protected Overrides Sub FillData(callback As RowProcessedCallback, ByRef TS As Byte())
        For Each Row In BOS.Cache.AccountInBanks.GetList(mCurrCode, mBankingMode)
            AddRow(Row)
        Next
        TS = BOS.Cache.AccountInBanks.TS
    End Sub

    Protected Overrides Sub FillUpdatedRows(key As Object)
        Dim Row As AccountInBanksRow
        Dim currKey As AccountInBanksRow.AccountInBanksRowKey
        ' key must be an AccountInBanksRowKey or CType throws; a row missing from the cache, for
        ' example after a delete, adds nothing.
        currKey = CType(key, AccountInBanksRow.AccountInBanksRowKey)
        Row = BOS.Cache.AccountInBanks.GetAccountInBankBySettlementAccount(currKey.SettlAccount, currKey.Curr)
        If Row IsNot Nothing Then
            AddRow(Row)
        End If
    End Sub

    Public Overrides Function ReloadRequired(CachedTS As Byte()) As Boolean
        Return BOS.Cache.AccountInBanks.ReloadRequired(CachedTS)
    End Function

    Public Sub Add(SettlAccount As String, Caption As String, Curr As String, SyntAcc As String,
                   IsDefault As Boolean, NextNum As String, BankingModeCode As String)

        ' Every text input is cleaned before it is validated, so the checks below see the same
        ' values that are later stored.
        SettlAccount = SettingsHelper.RemoveIllegalChars(SettlAccount)
        Caption = SettingsHelper.RemoveIllegalChars(Caption)
        Curr = SettingsHelper.RemoveIllegalChars(Curr)
        SyntAcc = SettingsHelper.RemoveIllegalChars(SyntAcc)
        NextNum = SettingsHelper.RemoveIllegalChars(NextNum)
        BankingModeCode = SettingsHelper.RemoveIllegalChars(BankingModeCode)

        ' Currency is required; a null, empty or all-blank value is rejected before any lookup,
        ' naming the Curr field.
        If String.IsNullOrWhiteSpace(Curr) Then
            Throw New ASException(
                String.Format(Core.Resources.FieldIsEmpty, Core.Resources.Currency), "Curr")
        End If

        ' The currency must exist in the currency cache; the error reports the trimmed account and
        ' currency.
        If BOS.Cache.Currencies.GetCurrencyByCode(Curr, True) Is Nothing Then
            Throw New ASException(
                String.Format(BusinessObjects.Resources.Resources.SettlAccCurrIntegrity, SettlAccount.Trim, Curr.Trim), "Curr")
        End If

        ' SyntAcc is optional, but when one is given it must exist in the account cache and must
        ' be a leaf account, otherwise the error names the SyntAcc field.
        If Not String.IsNullOrWhiteSpace(SyntAcc) Then
            Dim acc = BOS.Cache.Accounts.GetAccountByCode(SyntAcc, True)
            If acc Is Nothing Then
                Throw New ASException(
                    String.Format(BusinessObjects.Resources.Resources.ValidSettlAccAccount, SettlAccount.Trim, SyntAcc.Trim), "SyntAcc")
            End If
            If Not acc.Leaf Then
                Throw New ASException(
                    String.Format(BusinessObjects.Resources.Resources.IncorrectAccInSettlAcc, SettlAccount.Trim, SyntAcc.Trim), "SyntAcc")
            End If
        End If
        Using cmd As New SqlCommand
            cmd.Connection = BOS.Connection
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "asp_addAccInBank"
            With cmd
                .Parameters.Add("@Account", SqlDbType.NVarChar, 22).Value = SettlAccount
                ' @AccountForKey holds the account number with every hyphen removed, so
                ' "1234-5678" is stored as "12345678" next to the number as typed.
                .Parameters.Add("@AccountForKey", SqlDbType.NVarChar, 22).Value = Replace(SettlAccount, "-", "")
                .Parameters.Add("@Caption", SqlDbType.NVarChar, 50).Value = Caption
                .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = SyntAcc
                .Parameters.Add("@Default", SqlDbType.Bit).Value = IsDefault
                .Parameters.Add("@NextNum", SqlDbType.NVarChar, 13).Value = NextNum
                .Parameters.Add("@Curr", SqlDbType.NChar, 3).Value = Curr
                .Parameters.Add("@BankingMode", SqlDbType.Char, 1).Value = BankingModeCode
                .Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output
                .ExecuteNonQuery()
                ' A status of 2 means the row already exists; the message shows the hyphen-free
                ' number with the currency in brackets, e.g. "12345678 (USD)".
                If CInt(.Parameters("@Status").Value) = 2 Then
                    Dim key As String = Replace(SettlAccount, "-", "")
                    key += " (" + Curr + ")"
                    Throw New ASException(String.Format(Core.Resources.RowWithCodeAlreadyExists, key, Core.Resources.SettlementAccount))
                End If
                ' This runs only for a row flagged as default, and only once the insert has passed.
                If IsDefault Then
                    UpdateDefaultAccountNotDefault(SettlAccount, Curr)
                End If
            End With
        End Using
        ' Reached only after the insert and, where it applies, the default update have both
        ' succeeded.
        BOS.Cache.AccountInBanks.UpdateTS()
    End Sub

    Public Sub Edit(SettlAccount As String, Caption As String, Curr As String, OldCurr As String, SyntAcc As String,
                    IsDefault As Boolean, NextNum As String, BankingModeCode As String, TS As Byte())
        Using cmd As New SqlCommand
            cmd.Connection = BOS.Connection
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "asp_editAccInBank"
            With cmd
                .Parameters.Add("@Account", SqlDbType.NVarChar, 22).Value = SettlAccount
                .Parameters.Add("@Caption", SqlDbType.NVarChar, 50).Value = Caption
                .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = SyntAcc
                .Parameters.Add("@Default", SqlDbType.Bit).Value = IsDefault
                .Parameters.Add("@NextNum", SqlDbType.NVarChar, 13).Value = NextNum
                .Parameters.Add("@Curr", SqlDbType.NChar, 3).Value = Curr
                ' OldCurr is sent alongside Curr because currency is part of the key, so the
                ' procedure can find a row whose currency is being changed.
                .Parameters.Add("@OldCurr", SqlDbType.NChar, 3).Value = OldCurr
                .Parameters.Add("@BankingMode", SqlDbType.Char, 1).Value = BankingModeCode
                .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS
                .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                .Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output
                .ExecuteNonQuery()
                ' Status is tested before RowCount, so a duplicate account and currency is
                ' reported ahead of a concurrency failure; this message uses the number as passed,
                ' hyphens included.
                If CInt(.Parameters("@Status").Value) = 2 Then
                    Throw New ASException(String.Format(Core.Resources.RowWithCodeAlreadyExists, SettlAccount + " (" + Curr + ")", Core.Resources.SettlementAccount))
                End If
                ' Zero affected rows means the row no longer matched the supplied TS, so the edit
                ' is refused.
                If CInt(.Parameters("@RowCount").Value) = 0 Then
                    Throw New ASException(Core.Resources.RowChangedWhenEdited)
                End If
                ' As in Add, the default is cleared only after the update has passed both checks.
                If IsDefault Then
                    UpdateDefaultAccountNotDefault(SettlAccount, Curr)
                End If
            End With
        End Using
        BOS.Cache.AccountInBanks.UpdateTS()
    End Sub

    ''' <summary>
    ''' Account and currency identify the row, and TS guards against deleting a version the caller
    ''' has not seen.
    ''' </summary>
    Public Sub Delete(SettlAccount As String, Curr As String, TS As Byte())
        Using cmd As New SqlCommand
            cmd.Connection = BOS.Connection
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "asp_deleteAccInBank"
            With cmd
                .Parameters.Add("@Account", SqlDbType.NVarChar, 22).Value = SettlAccount
                .Parameters.Add("@Curr", SqlDbType.NChar, 3).Value = Curr
                .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS
                .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                .ExecuteNonQuery()
                ' Zero affected rows means the account, currency and TS no longer matched, and the
                ' delete is refused.
                If CInt(.Parameters("@RowCount").Value) = 0 Then
                    Throw New ASException(Core.Resources.RowChangedWhenDeleted)
                End If
            End With
        End Using
        BOS.Cache.AccountInBanks.UpdateTS()
    End Sub

    ''' <summary>
    ''' Sends the just-saved account and currency to asp_setDefaultAccountNotDefault as its own
    ''' command on the shared connection; it reads no output and checks no status.
    ''' </summary>
    Private Sub UpdateDefaultAccountNotDefault(SettlAccount As String, Curr As String)
        Using cmd As New SqlCommand
            cmd.Connection = BOS.Connection
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "asp_setDefaultAccountNotDefault"
            With cmd
                .Parameters.Add("@Account", SqlDbType.NVarChar, 22).Value = SettlAccount
                .Parameters.Add("@Curr", SqlDbType.NChar, 3).Value = Curr
                .ExecuteNonQuery()
            End With
        End Using
    End Sub

End Class

Public Class AccountInBanksRow
    Implements IMatchedUpdateKey

    Private _SettlAccount As String = ""
    Private _Caption As String = ""
    Private _Curr As String = ""
    Private _SyntAcc As String = ""
    Private _IsDefault As Boolean
    Private _NextNum As String = ""
    Private _BankingModeCode As String = ""
    Private _BankingModeCaption As String = ""
    Public TS(0 To 7) As Byte

    ''' <summary>
    ''' The same account number can appear once for each currency, so both fields together make up
    ''' the key used by Matched and FillUpdatedRows.
    ''' </summary>
    Public Class AccountInBanksRowKey
        Property SettlAccount As String
        Property Curr As String
    End Class


    Public Property SettlAccount As String
        Get
            Return _SettlAccount
        End Get
        Set(value As String)
            _SettlAccount = value
        End Set
    End Property

    Public Property Caption As String
        Get
            Return _Caption
        End Get
        Set(value As String)
            _Caption = value
        End Set
    End Property

    Public Property Curr As String
        Get
            Return _Curr
        End Get
        Set(value As String)
            _Curr = value
        End Set
    End Property

    Public Property SyntAcc As String
        Get
            Return _SyntAcc
        End Get
        Set(value As String)
            _SyntAcc = value
        End Set
    End Property

    Public Property IsDefault As Boolean
        Get
            Return _IsDefault
        End Get
        Set(value As Boolean)
            _IsDefault = value
        End Set
    End Property

    Public Property NextNum As String
        Get
            Return _NextNum
        End Get
        Set(value As String)
            _NextNum = value
        End Set
    End Property

    Public Property BankingModeCode As String
        Get
            Return _BankingModeCode
        End Get
        Set(value As String)
            _BankingModeCode = value
        End Set
    End Property

    ''' <summary>
    ''' Not sent to any procedure in this file; only BankingModeCode is written by Add and Edit.
    ''' </summary>
    Public Property BankingModeCaption As String
        Get
            Return _BankingModeCaption
        End Get
        Set(value As String)
            _BankingModeCaption = value
        End Set
    End Property

    ''' <summary>
    ''' True only when both the account number and the currency equal the key's; a key of another
    ''' type makes CType throw.
    ''' </summary>
    Public Function Matched(Key As Object) As Boolean Implements IMatchedUpdateKey.Matched
        Dim CurrKey As AccountInBanksRowKey = CType(Key, AccountInBanksRowKey)
        Return CurrKey.SettlAccount = SettlAccount AndAlso CurrKey.Curr = Curr
    End Function

    ''' <summary>
    ''' TS is an array, so the clone shares the original's eight bytes rather than holding a copy.
    ''' </summary>
    Public Function Clone() As AccountInBanksRow
        Return New AccountInBanksRow With {
            .SettlAccount = SettlAccount,
            .Caption = Caption,
            .Curr = Curr,
            .SyntAcc = SyntAcc,
            .IsDefault = IsDefault,
            .NextNum = NextNum,
            .BankingModeCode = BankingModeCode,
            .BankingModeCaption = BankingModeCaption,
            .TS = TS
        }
    End Function
End Class
End Namespace
