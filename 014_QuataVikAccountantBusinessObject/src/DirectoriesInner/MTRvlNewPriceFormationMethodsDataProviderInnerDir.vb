' Lists four methods of forming a new price as code/caption pairs: coefficient (1), price list
' (2), sum of distribution (3) and fixed price (4). The first two captions come from the shared
' Core resources and the last two from this assembly's. The order never changes.
Imports QuataVik.Core.DirectoriesInner

Namespace DirectoriesInner
	Public Class MTRvlNewPriceFormationMethodsDataProviderInnerDir
		Inherits Core.DirectoriesInner.CodeCaptionPairsDataProvider

		Friend Sub New(BOS As BusinessObjectsServer)
			MyBase.New(BOS)
		End Sub

		Protected Overrides Sub FillData(callback As Core.RowProcessedCallback, ByRef TS() As Byte)
			Dim CCPRow As New Core.DirectoriesInner.CodeCaptionPairsRow
			CCPRow.Code = 1
			CCPRow.Caption = Core.Resources.Coefficient
			AddRow(CCPRow)

			CCPRow = New Core.DirectoriesInner.CodeCaptionPairsRow
			CCPRow.Code = 2
			CCPRow.Caption = Core.Resources.PriceList
			AddRow(CCPRow)

			CCPRow = New Core.DirectoriesInner.CodeCaptionPairsRow
			CCPRow.Code = 3
			CCPRow.Caption = Resources.Resources.SumOfDistribution
			AddRow(CCPRow)

			CCPRow = New Core.DirectoriesInner.CodeCaptionPairsRow
			CCPRow.Code = 4
			CCPRow.Caption = Resources.Resources.FixedPrice
			AddRow(CCPRow)
		End Sub

	End Class
End Namespace
