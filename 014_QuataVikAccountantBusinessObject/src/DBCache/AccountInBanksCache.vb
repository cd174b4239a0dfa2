' Caches the ACCOUNTSINBANK table, whose rows tie a settlement account to a caption, a currency,
' an fACC account, a default flag, a next number and a banking mode. It answers filtered list and
' settlement-account queries from memory. Banking mode captions are read once in the constructor
' and copied onto rows during each Reload. Reload fills a flat list and a dictionary from each
' settlement account to its rows. Every reader calls the base ReloadIfNecessary first and returns
' Clone results instead of the cached rows.
Imports QuataVik.Core.DirectoriesInner
Imports QuataVik.Accountant.BusinessObjects.DirectoriesInner
Imports QuataVik.Accountant.BusinessObjects.Directories

Namespace DBCache
	Public Class AccountInBanksCache
		Inherits QuataVik.Core.DBCache.DBCache(Of BusinessObjectsServer)

		Private AccountInBanksList As List(Of AccountInBanksRow)
		Private AccountInBanksBySettAcc As Dictionary(Of String, List(Of AccountInBanksRow))
		Private BankingModes As Dictionary(Of String, String)

		Friend Sub New(ByVal BOS as BusinessObjectsServer)
			MyBase.New(BOS)

			CacheId = 9

			AccountInBanksList = New List(Of AccountInBanksRow)
			AccountInBanksBySettAcc = New Dictionary(Of String, List(Of AccountInBanksRow))
			BankingModes= New Dictionary(Of String, String)
			' Loaded only here, not in Reload, so a mode added later gets no caption until a new
			' cache is built. A duplicate fCode makes Add throw.
			Dim BankingModesDP As BankingModesDataProvider = BOS.Data.GetBankingModesDataProviderInnerDir
			For Each row As fCodefCaptionPairsRow in BankingModesDP.Execute(Nothing)
			    BankingModes.Add(row.fCode, row.fCaption)
            Next

		End Sub

		Protected Overrides Sub Reload()
			AccountInBanksList.Clear()
			AccountInBanksBySettAcc.Clear()

			Using cmd As New SqlClient.SqlCommand
				cmd.Connection = BOS.Connection
				' Default accounts come first, then the rest by account. The per-account lists
				' keep this order, and the currency overload below relies on it to prefer a
				' default row.
				cmd.CommandText = " SELECT   fACCOUNT, fCAPTION, fCURR, fACC , fDEFAULT, fNEXTNUM, fBANKINGMODE, fTS " & _
					" FROM ACCOUNTSINBANK " & _
					" ORDER BY fDEFAULT DESC, fACCOUNT ASC "

				Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader()
                    Dim ordSettlAccount As Integer = dr.GetOrdinal("fACCOUNT")
                    Dim ordCaption As Integer = dr.GetOrdinal("fCAPTION")
                    Dim ordCurr As Integer = dr.GetOrdinal("fCURR")
                    Dim ordAcc As Integer = dr.GetOrdinal("fACC")
                    Dim ordIsDef As Integer = dr.GetOrdinal("fDEFAULT")
                    Dim ordNextNum As Integer = dr.GetOrdinal("fNEXTNUM")
                    Dim ordBankingModeCode As Integer = dr.GetOrdinal("fBANKINGMODE")
                    Dim ordTs As Integer = dr.GetOrdinal("fTS")

                    While dr.Read()
						Dim Row As New AccountInBanksRow
						With Row
							.SettlAccount = dr.GetString(ordSettlAccount)
							.Caption = dr.GetString(ordCaption)
							.Curr = dr.GetString(ordCurr)
							.SyntAcc = dr.GetString(ordAcc)
                            .IsDefault = dr.GetBoolean(ordIsDef)
                            .NextNum = dr.GetString(ordNextNum)
                            .BankingModeCode = dr.GetString(ordBankingModeCode)
                            ' A blank or unknown mode code leaves BankingModeCaption unset rather
                            ' than failing the load.
                            If Not String.IsNullOrWhiteSpace(.BankingModeCode) AndAlso BankingModes.ContainsKey(.BankingModeCode) Then
                                .BankingModeCaption = BankingModes(.BankingModeCode)
                            End If

                            dr.GetBytes(ordTs, 0, .TS, 0, 8)
						End With

						AccountInBanksList.Add( Row)

						' Keyed by the untrimmed fACCOUNT value, so callers must pass the account
						' exactly as stored.
						If AccountInBanksBySettAcc.ContainsKey(Row.SettlAccount) Then
							AccountInBanksBySettAcc(Row.SettlAccount).Add(Row)
						Else
							AccountInBanksBySettAcc.Add(Row.SettlAccount, New List(Of AccountInBanksRow)({Row}))
						End If

					End While
				End Using
			End Using

		End Sub

		Public Function GetList(optional CurrCode As String = "", optional BankingMode As String = "") As List(Of AccountInBanksRow)
			ReloadIfNecessary()

			Dim listRowsForReturn As New List(Of AccountInBanksRow)
			Dim addRow AS Boolean

			For Each Row As AccountInBanksRow In AccountInBanksList
			    addRow = True
			    ' A blank or whitespace filter means no filter. Currency is compared with trailing
			    ' blanks removed on both sides, and banking mode is compared exactly: with
			    ' CurrCode "USD", a row whose fCURR is "USD " passes.
			    If Not String.IsNullOrWhiteSpace(CurrCode) Then
			        addRow = Row.Curr.TrimEnd = CurrCode.TrimEnd
			    End If
			    If addRow AndAlso Not String.IsNullOrWhiteSpace(BankingMode) Then
			        addRow = Row.BankingModeCode = BankingMode
			    End If

			    If addRow Then
			        listRowsForReturn.Add(Row.Clone)
			    End If
            Next

			Return listRowsForReturn
		End Function

		Public Function GetAccountInBankBySettlementAccount(SettlementAccount As string) As List(Of AccountInBanksRow)
			ReloadIfNecessary()

			If AccountInBanksBySettAcc.ContainsKey(SettlementAccount) Then
				Return (From item As AccountInBanksRow In AccountInBanksBySettAcc(SettlementAccount) Select item.Clone).ToList
			Else
				' An unknown account gives Nothing rather than an empty list.
				Return Nothing
			End If
		End Function

		Public Function GetAccountInBankBySettlementAccount(SettlementAccount As string, Curr As String) As AccountInBanksRow
			ReloadIfNecessary()

			If AccountInBanksBySettAcc.ContainsKey(SettlementAccount) Then
				' Currency is compared here without trimming, unlike in GetList. Because the rows
				' are in default-first order, if account X has both a non-default and a default
				' USD row, the default one is returned.
				Dim l As IEnumerable(Of AccountInBanksRow) = AccountInBanksBySettAcc(SettlementAccount).Where(Function(row) row.Curr = Curr)
				If l.Count > 0 Then
					Return l(0).Clone
				End If
			End If

			Return Nothing
		End Function
	End Class

End Namespace
