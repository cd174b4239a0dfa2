' Builds one material turnover report from several databases. For each listed database it connects
' a new server, runs a plain turnover provider with this provider's filters, and appends that
' provider's rows here. A set material code skips any database where that code is not found.
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core
Imports QuataVik.Core.Directories

Namespace Reports

	Public Class MTTurnOversByDatabasesDataProvider
		Inherits MTTurnOversDataProvider

		Dim _onlyForTAccount As Boolean
		''' <summary>
		''' Set by the constructor and walked by FillData, so a Nothing list throws when the loop
		''' starts.
		''' </summary>
		Dim _databasesList As List(Of DatabasesRow) = Nothing
		Public Property MaterialCode As String = String.Empty

		Public Sub New(bos As BusinessObjectsServer, listOfDatabases As List(Of DatabasesRow), Optional onlyForTAccount As Boolean = False)
			MyBase.New(bos, onlyForTAccount)
			_databasesList = listOfDatabases
			_onlyForTAccount = onlyForTAccount
		End Sub

		Public Overrides ReadOnly Property IsSSQLBased As Boolean
			Get
				Return False
			End Get
		End Property

		Protected Overrides Sub FillData(callback As RowProcessedCallback, ByRef ts() As Byte)
			For Each databaseRow In _databasesList
				Dim server = New BusinessObjectsServer(databaseRow.ServerName)
				server.ConnectionManager.DbName = databaseRow.Name
				' With no material code set, -1 is passed on as MTID.
				Dim materialID As Integer = -1
				If Not String.IsNullOrWhiteSpace(MaterialCode) Then
					Dim material = server.Cache.Materials.GetMaterialByCode(MaterialCode, True)
					If material IsNot Nothing Then
						materialID = material.MTID
					Else
						server.Logout()
						Continue For
					End If
				End If
				' The inner provider copies this provider's filters; only MTID is swapped for the
				' ID found in this database.
				Dim provider = New MTTurnOversDataProvider(server, _onlyForTAccount) With {
					.DateBegin = Me.DateBegin, .DateEnd = Me.DateEnd, .Storage = Me.Storage, .MaterialGroup = Me.MaterialGroup,
					.MTID = materialID, .AccountCode = Me.AccountCode,
					.ShowByDifferentParties = Me.ShowByDifferentParties,
					.ShowByOperations = Me.ShowByOperations, .ShowSaleSum = Me.ShowSaleSum, .ShowVATSumma = Me.ShowVATSumma,
					.MTCodeCaptionOption = Me.MTCodeCaptionOption,
					.MTGroupCodeCaptionOption = Me.MTGroupCodeCaptionOption, .StorageCodeCaptionOption = Me.StorageCodeCaptionOption
				}
				Try
					provider.Execute(Nothing).ForEach(Sub(row)
														  MyBase.AddRow(row)
													  End Sub)
				Finally
					' Runs even if Execute throws, so every connected server is logged out.
					server.Logout()
				End Try
			Next
		End Sub

		''' <summary>
		''' Left empty and does not call the base, so no after-fill step runs on the combined rows.
		''' </summary>
		Protected Overrides Sub AfterFillRows(callback As RowProcessedCallback)

		End Sub
	End Class
End Namespace
