' Caches one of five code-and-caption tables, chosen by name in the constructor. It serves the
' table as a cloned list, as a single row by code, or as a code-to-caption dictionary. Reload
' reads the table in fCODE order into a list and into a dictionary keyed by the raw code. Readers
' call the base ReloadIfNecessary first.
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.Directories

Namespace DBCache
	Public Class CodeCaptionPairsCache
		Inherits QuataVik.Core.DBCache.DBCache(Of BusinessObjectsServer)

		Private RowsList As List(Of CodeCaptionPairsRow)
		Private RowsByCode As Dictionary(Of String, CodeCaptionPairsRow)

		Private sTableName As String
		Private LengthCodeField As Short

		Friend Sub New(ByVal bos as BusinessObjectsServer, ByVal tableName As String)
			MyBase.New(bos)

			sTableName = tableName

			' Only these five names are accepted, and each has its own CacheId. Any other name
			' throws before anything is set up, so the name later spliced into the SELECT is
			' always one of these.
			Select Case sTableName
				Case "STDCOMM"
					CacheId = 103
				Case "DEPARTMENTS"
					CacheId = 104
				Case "POSITIONS"
					CacheId = 105
				Case "PROFESSIONS"
					CacheId = 106
				Case "COUNTRIES"
					CacheId = 107
				Case Else
					Throw New QuataVik.Core.ASException(String.Format(QuataVik.Core.Resources.InvalidTableName, sTableName))
			End Select

			RowsList = New List(Of CodeCaptionPairsRow)
			RowsByCode = New Dictionary(Of String, CodeCaptionPairsRow)
			' Length of the code field, which GetRowByCode uses to bring a lookup code into the
			' form stored as a key.
			LengthCodeField = bos.Data().GetCodeCaptionPairsDataProvider(sTableName).LengthCodeField

		End Sub

		Protected Overrides Sub Reload()
			RowsList.Clear()
			RowsByCode.Clear()

			Using cmd As New SqlClient.SqlCommand
				cmd.Connection = BOS.Connection
				cmd.CommandText = " SELECT fCODE, fCAPTION, fTS FROM " & sTableName & " ORDER BY fCODE "
				Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader()
					Dim ordCode As Integer = dr.GetOrdinal("fCODE")
					Dim ordCaption As Integer = dr.GetOrdinal("fCAPTION")
					Dim ordTs As Integer = dr.GetOrdinal("fTS")

					While dr.Read()
						Dim row As New CodeCaptionPairsRow
						With row
							.Code = dr.GetString(ordCode)
							.Caption = dr.GetString(ordCaption)

							dr.GetBytes(ordTs, 0, .TS, 0, 8)

						End With
						RowsList.Add(row)
						RowsByCode.Add(row.Code, row)
					End While
				End Using
			End Using

		End Sub


		Public Function GetList() As List(Of CodeCaptionPairsRow)
			ReloadIfNecessary()

			Dim listRowsForReturn As New List(Of CodeCaptionPairsRow)

			For Each row As CodeCaptionPairsRow In RowsList
				listRowsForReturn.Add(row.Clone)
			Next

			Return listRowsForReturn

		End Function

		Public Function GetRowByCode(code As String, Optional ByVal checkRelevance As Boolean = True) As CodeCaptionPairsRow
			' With checkRelevance False, the lookup uses whatever is loaded. Before any Reload the
			' dictionary is empty, so the result is Nothing.
			If checkRelevance = True Then
				ReloadIfNecessary()
			End If

			If RowsByCode.ContainsKey(code.LeftAlign(LengthCodeField)) Then
				Return RowsByCode(code.LeftAlign(LengthCodeField)).Clone
			Else
				Return Nothing
			End If

		End Function

		Public Function GetDictionary() As Dictionary(Of String, String)
			ReloadIfNecessary()

			Dim DictionaryRowsForReturn As New Dictionary(Of String, String)

			For Each row As CodeCaptionPairsRow In RowsList
				' Keys are the raw stored codes and are not passed through LeftAlign.
				DictionaryRowsForReturn.Add(row.Code , row.Caption)
			Next

			Return DictionaryRowsForReturn
		End Function


	End Class

End Namespace
