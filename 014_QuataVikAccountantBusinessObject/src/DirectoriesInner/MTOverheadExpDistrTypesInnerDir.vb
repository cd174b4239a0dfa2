' Offers two ways of distributing overhead expenses: automatic (code 1) and manual (code 2). The
' codes are integer literals, while most sibling providers use string literals.
Imports QuataVik.Core.DirectoriesInner
Namespace DirectoriesInner
	Public Class MTOverheadExpDistrTypesInnerDir
		Inherits Core.DirectoriesInner.CodeCaptionPairsDataProvider
		Friend Sub New(BOS As BusinessObjectsServer)
			MyBase.New(BOS)
		End Sub
		Protected Overrides Sub FillData(callback As Core.RowProcessedCallback, ByRef TS() As Byte)
			Dim CCPRow As New Core.DirectoriesInner.CodeCaptionPairsRow
			CCPRow.Code = 1
			CCPRow.Caption = Resources.Resources.Automatically
			AddRow(CCPRow)

			CCPRow = New Core.DirectoriesInner.CodeCaptionPairsRow
			CCPRow.Code = 2
			CCPRow.Caption = Resources.Resources.Manually
			AddRow(CCPRow)
		End Sub

	End Class
End Namespace
