' Adds extra delete checks to the shared bank provider. ValidateDelete first runs the base checks.
' Under the Armenia localization it then looks for partner settlement accounts, employee deposit
' accounts and accounts in bank whose numbers begin with the bank code. The first match found
' stops the delete with an ASException.
Imports System.Data.SqlClient
Imports QuataVik.Core
Imports QuataVik.Core.Directories

Namespace Directories
Public Class BanksDataProvider
    Inherits BanksDataProviderBase

    Friend Sub New(BOS As BusinessObjectsServer)
        MyBase.new(BOS)
    End Sub

    ''' <summary>
    ''' The base checks run first, so their errors take priority; the extra lookups run only under
    ''' the Armenia localization, in a fixed order.
    ''' </summary>
    Public Overrides Sub ValidateDelete(Code As String)
        MyBase.ValidateDelete(Code)
        If Core.SettingsHelper.Localization = Localizations.Armenia Then
            BankFoundInPartners(Code)
            BankFoundInEmployees(Code)
            BankFoundInAccountsInBank(Code)
        End If
    End Sub

    Private Sub BankFoundInPartners(ByVal BankCode As String)
        Using cmd As New SqlCommand
            cmd.Connection = BOS.Connection
            cmd.CommandText =
"SELECT TOP(1) PART.fPARTCODE, fACCOUNT FROM PARTACCOUNTSINBANK  " +
" INNER JOIN PARTNERS AS PART           " +
"ON (PARTACCOUNTSINBANK.fPARTID = PART.fPARTID)" +
" WHERE fACCOUNT LIKE @BankCode"
            With cmd
                ' The trimmed code gets a trailing "%" so LIKE matches any account number that
                ' starts with it, e.g. "ABC" becomes "ABC%"; the size leaves one character for the
                ' wildcard.
                .Parameters.Add("@BankCode", SqlDbType.NVarChar, CommonConstants.LenBank() + 1).Value = BankCode.Trim + "%"
                Using rdr As SqlDataReader = .ExecuteReader
                    With rdr
                        ' TOP(1) means at most one row is read, and it supplies the partner code
                        ' and account number shown in the error.
                        If .Read Then
                            Throw New ASException(String.Format(BusinessObjects.Resources.Resources.PartHaveSettlAcc,
                                                        .GetString(.GetOrdinal("fPARTCODE")).Trim,
                                                        .GetString(.GetOrdinal("fACCOUNT")).Trim))
                        End If
                    End With
                End Using
            End With
        End Using
    End Sub

    Private Sub BankFoundInEmployees(ByVal BankCode As String)
        Using cmd As New SqlCommand
            cmd.Connection = BOS.Connection
            cmd.CommandText =
"SELECT TOP(1) fEMPLCODE, fDEPOSITACC FROM EMPLOYEES WHERE fDEPOSITACC LIKE @BankCode"
            With cmd
                ' Uses the same prefix pattern as the partner check, applied to employee deposit
                ' account numbers.
                .Parameters.Add("@BankCode", SqlDbType.NVarChar, CommonConstants.LenBank() + 1).Value = BankCode.Trim + "%"
                Using rdr As SqlDataReader = .ExecuteReader
                    With rdr
                        If .Read Then
                            Throw New ASException(String.Format(BusinessObjects.Resources.Resources.EmpHaveDepositAcc,
                                                        .GetString(.GetOrdinal("fEMPLCODE")).Trim,
                                                        .GetString(.GetOrdinal("fDEPOSITACC")).Trim))
                        End If
                    End With
                End Using
            End With
        End Using
    End Sub

    Private Sub BankFoundInAccountsInBank(ByVal BankCode As String)
        Using cmd As New SqlCommand
            cmd.Connection = BOS.Connection
            cmd.CommandText =
" IF EXISTS(SELECT * FROM ACCOUNTSINBANK " +
" WHERE fACCOUNT LIKE @BankCode) " +
" SELECT 1" +
" ELSE" +
" SELECT 0 "
            With cmd
                .Parameters.Add("@BankCode", SqlDbType.NVarChar, CommonConstants.LenBank() + 1).Value = BankCode.Trim + "%"

                ' The query returns 1 or 0, so any positive value means at least one account in
                ' bank starts with the code.
                If CType(.ExecuteScalar(), Int16) > 0 Then
                    Throw New ASException(String.Format(Core.Resources.ErrExistSettlAccByBank, BankCode.Trim))
                End If
            End With
        End Using
    End Sub
End Class
End Namespace
