' Lists the two kinds of complect part as code/caption pairs. Code "1" is a material value and
' code "2" is a service. They are added in that fixed order on each fill.
Namespace DirectoriesInner
	Public Class ComplectPartTypesDataProvider

		Inherits Core.DirectoriesInner.CodeCaptionPairsDataProvider

		Friend Sub New(BOS As BusinessObjectsServer)
			MyBase.New(BOS)
		End Sub

		Protected Overrides Sub FillData(callback As Core.RowProcessedCallback, ByRef TS() As Byte)
			Dim CCPRow As New Core.DirectoriesInner.CodeCaptionPairsRow
			CCPRow.Code = "1"
			CCPRow.Caption = Resources.Resources.MaterialValue
			AddRow(CCPRow)

			CCPRow = New Core.DirectoriesInner.CodeCaptionPairsRow
			CCPRow.Code = "2"
			CCPRow.Caption = Core.Resources.Service
			AddRow(CCPRow)
		End Sub

	End Class
End Namespace
