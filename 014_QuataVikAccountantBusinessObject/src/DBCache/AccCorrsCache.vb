' Keeps an in-memory copy of the ACCCORRS table, where each row pairs an account with a
' corresponding account and a description. It serves that copy as a full list or as a lookup by
' pair. Reload fills a list in fACC, fACCCORR order and a dictionary keyed by both accounts. Both
' public readers first call CheckRelevance, which asks the base cache to reload unless KeepCache
' is set and a load has already finished.
Imports QuataVik.Accountant.BusinessObjects.Directories

Namespace DBCache
	Public Class AccCorrsCache
		Inherits QuataVik.Core.DBCache.DBCache(Of BusinessObjectsServer)

		Private AccCorrsList As List(Of AccCorrsRow)
		Private AccCorrsByPairs As Dictionary(Of String, AccCorrsRow)
		''' <summary>
		''' Set only at the end of a completed Reload, so KeepCache cannot skip the first load.
		''' </summary>
		Private mLoaded As Boolean

		''' <summary>
		''' While True, the pairs loaded once are kept: lookups skip the stamp check, so no change
		''' made later in ACCCORRS drops them.
		''' </summary>
		Public Property KeepCache As Boolean

        Friend Sub New(ByVal BOS as BusinessObjectsServer)
            MyBase.New(BOS)

			CacheId = 8

			AccCorrsList = New List(Of AccCorrsRow)
			AccCorrsByPairs = New Dictionary(Of String, AccCorrsRow)

		End Sub

		Protected Overrides Sub Reload()
			AccCorrsList.Clear()
			AccCorrsByPairs.Clear()

			Using cmd As New SqlClient.SqlCommand
				cmd.Connection = BOS.Connection
				cmd.CommandText = " SELECT fACC, fACCCORR, fDESCR, fTS " & _
						 " FROM ACCCORRS " & _
						 " ORDER BY fACC, fACCCORR "

				Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader()
					Dim ordAccount As Integer = dr.GetOrdinal("fACC")
					Dim ordAccountCorr As Integer = dr.GetOrdinal("fACCCORR")
					Dim ordDescr As Integer = dr.GetOrdinal("fDESCR")
					Dim ordTs As Integer = dr.GetOrdinal("fTS")


					While dr.Read()
						Dim Row As New AccCorrsRow
						With Row
							.SyntAcc = dr.GetString(ordAccount)
							.CorrSyntAcc = dr.GetString(ordAccountCorr)
							.Description = dr.GetString(ordDescr)

							dr.GetBytes(ordTs, 0, .TS, 0, 8)
						End With
						AccCorrsList.Add(Row)
						' The key is both accounts with trailing blanks removed, joined by "!":
						' fACC "60  " and fACCCORR "51 " give "60!51". If two rows trim to the
						' same key, Add throws.
						AccCorrsByPairs.Add(Row.SyntAcc.TrimEnd() & "!" & Row.CorrSyntAcc.TrimEnd(), Row)

					End While
				End Using
			End Using
			mLoaded = True

			End Sub

		Private Sub CheckRelevance()
			If KeepCache AndAlso mLoaded Then Return
			ReloadIfNecessary()
		End Sub

		Public Function GetList() As List(Of AccCorrsRow)
			CheckRelevance()

			Dim listRowsForReturn As New List(Of AccCorrsRow)

			For Each Row As AccCorrsRow In AccCorrsList
				listRowsForReturn.Add(Row.Clone)
			Next

			Return listRowsForReturn

		End Function

		Public Function GetAccCorrByPairs(AccCorrByPairs As AccCorrsRow.AccCorrsRowKey) As AccCorrsRow
			CheckRelevance()
			' Built the same way as the key in Reload, so padded and unpadded account codes find
			' the same row.
			Dim key As String = AccCorrByPairs.SyntAcc.TrimEnd & "!" & AccCorrByPairs.CorrSyntAcc.TrimEnd()

			If AccCorrsByPairs.ContainsKey(key) Then
				Return AccCorrsByPairs(key).Clone
			Else
				Return Nothing
			End If

		End Function

	End Class

End Namespace
