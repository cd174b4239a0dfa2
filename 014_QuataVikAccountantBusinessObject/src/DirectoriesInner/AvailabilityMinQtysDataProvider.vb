' Supplies a fixed two-entry code/caption list: code "1" shows minimum counts and code "2" shows
' everything. FillData adds them in that order.
Imports QuataVik.Core.DirectoriesInner
Namespace DirectoriesInner

	Public Class AvailabilityMinQtysDataProvider
		Inherits Core.DirectoriesInner.CodeCaptionPairsDataProvider


		Friend Sub New(BOS As BusinessObjectsServer)
			MyBase.New(BOS)
		End Sub

		Protected Overrides Sub FillData(callback As Core.RowProcessedCallback, ByRef TS() As Byte)
			Dim CCPRow As New Core.DirectoriesInner.CodeCaptionPairsRow
			CCPRow.Code = "1"
			CCPRow.Caption = Resources.Resources.ShowMinCounts
			AddRow(CCPRow)

			CCPRow = New Core.DirectoriesInner.CodeCaptionPairsRow
			CCPRow.Code = "2"
			CCPRow.Caption = Core.Resources.ShowAll
			AddRow(CCPRow)
		End Sub

	End Class
End Namespace
