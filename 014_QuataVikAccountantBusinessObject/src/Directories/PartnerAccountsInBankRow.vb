' Holds one partner bank account row and lets the update machinery find it by a composite key of
' partner ID and settlement account.
Imports QuataVik.Core

Namespace Directories

  Public Class PartnerAccountsInBankRow
    Implements IMatchedUpdateKey

    Public Property PartID As Integer
    Public Property PartCode As String = ""
    Public Property PartCaption As String = ""
    Public Property SettlAccount As String = ""
    Public Property Caption As String = ""
    Public Property IsDefault As Boolean

    Public TS(7) As Byte

    ''' <summary>
    ''' Casts Key to PartnerAccountsInBankRowKey and matches only when both PartID and SettlAccount
    ''' are equal, so a key of any other type makes the cast throw.
    ''' </summary>
    Public Function Matched(Key As Object) As Boolean Implements IMatchedUpdateKey.Matched
      Dim AKey As PartnerAccountsInBankRowKey = CType(Key, PartnerAccountsInBankRowKey)
      Return AKey.PartID = Me.PartID AndAlso AKey.SettlAccount = Me.SettlAccount
    End Function

    Public Class PartnerAccountsInBankRowKey
      Public Property PartID As Integer
      Public Property SettlAccount As String
    End Class

  End Class

End Namespace
