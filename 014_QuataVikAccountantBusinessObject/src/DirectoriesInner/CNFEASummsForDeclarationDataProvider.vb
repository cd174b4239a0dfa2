' Exposes an in-memory list of declaration sum rows as a data provider that isn't SQL-based. After
' filling, it builds a key dictionary that maps each row's CNFEA code to itself.
Imports QuataVik.Core.DirectoriesInner

Namespace DirectoriesInner
	Public Class CNFEASummsForDeclarationDataProvider : Inherits Core.DataProviderBase(Of QuataVik.Accountant.BusinessObjects.MTImportDeclaration.MTImportDeclarationSummsRow, BusinessObjectsServer)
		Private InnerList As List(Of MTImportDeclaration.MTImportDeclarationSummsRow)
		Sub New(BOS As BusinessObjectsServer, Source As List(Of MTImportDeclaration.MTImportDeclarationSummsRow))
			MyBase.New(BOS)
			InnerList = Source
		End Sub

		Protected Overrides Sub FillData(callback As Core.RowProcessedCallback, ByRef TS() As Byte)
			' Rows are added in the source list's order. The field refers to the caller's list, so
			' changes made to it before filling show up.
			For Each Row As MTImportDeclaration.MTImportDeclarationSummsRow In InnerList
				AddRow(CType(Row, MTImportDeclaration.MTImportDeclarationSummsRow))
			Next
		End Sub

		Public Overrides ReadOnly Property IsSSQLBased As Boolean
			Get
				Return False
			End Get
		End Property

		Public Overrides ReadOnly Property EnableKeyValuesDictionary As Boolean
			Get
				Return True
			End Get
		End Property

		Protected Overrides Sub AfterFillRows(callback As Core.RowProcessedCallback)
			' The dictionary is created anew on each fill, so keys from an earlier fill don't
			' remain.
			mKeyValuesDict = New Dictionary(Of String, String)
			For Each Row As MTImportDeclaration.MTImportDeclarationSummsRow In Rows
				' Dictionary.Add throws on a repeated key, so CNFEA codes must be unique within
				' the source list.
				mKeyValuesDict.Add(Row.CNFEACode, Row.CNFEACode)
			Next
		End Sub
	End Class
End Namespace
