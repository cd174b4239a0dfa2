' Offers who pays as a two-entry code/caption list: the employer (code "1") or the national budget
' (code "2"). They are added in that order on each fill.
Imports QuataVik.Core.DirectoriesInner

Namespace DirectoriesInner
	Public Class PaidByTypesDataProvider
		Inherits Core.DirectoriesInner.CodeCaptionPairsDataProvider
		Friend Sub New(BOS As BusinessObjectsServer)
			MyBase.New(BOS)
		End Sub

		Protected Overrides Sub FillData(callback As Core.RowProcessedCallback, ByRef TS() As Byte)
			Dim CCPRow As New Core.DirectoriesInner.CodeCaptionPairsRow
			CCPRow.Code = "1"
			CCPRow.Caption = Resources.Resources.AtEmployer
			AddRow(CCPRow)

			CCPRow = New Core.DirectoriesInner.CodeCaptionPairsRow
			CCPRow.Code = "2"
			CCPRow.Caption = Resources.Resources.AtNationBudget
			AddRow(CCPRow)
		End Sub
	End Class
End Namespace
