' Offers two ways to show a code and caption: separately (code "1") or together (code "2"). The
' non-MT review-option provider gives these captions codes "2" and "3", so codes don't carry over
' between the two lists.
Imports QuataVik.Core.DirectoriesInner
Imports QuataVik.Accountant.BusinessObjects.Resources

Namespace DirectoriesInner

	Public Class MTCodeCaptionReviewOptionDataProvider
		Inherits Core.DirectoriesInner.CodeCaptionPairsDataProvider


		Friend Sub New(BOS As BusinessObjectsServer)
			MyBase.New(BOS)
		End Sub


		Protected Overrides Sub FillData(callback As Core.RowProcessedCallback, ByRef TS() As Byte)
			Dim CCPRow As New Core.DirectoriesInner.CodeCaptionPairsRow
			CCPRow.Code = "1"
			CCPRow.Caption = Resources.Resources.CodeAndCaptionSeparately
			AddRow(CCPRow)

			CCPRow = New Core.DirectoriesInner.CodeCaptionPairsRow
			CCPRow.Code = "2"
			CCPRow.Caption = Resources.Resources.CodeAndCaptionTogether
			AddRow(CCPRow)
		End Sub

	End Class
End Namespace
