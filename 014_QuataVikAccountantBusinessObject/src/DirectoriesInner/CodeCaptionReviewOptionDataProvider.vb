' Offers three ways to show a code and caption: code alone ("1"), code and caption separately
' ("2"), or together ("3"). The MT variant drops code-alone, so the same captions have codes "1"
' and "2" there.
Imports QuataVik.Core.DirectoriesInner
Imports QuataVik.Accountant.BusinessObjects.Resources

Namespace DirectoriesInner

	Public Class CodeCaptionReviewOptionDataProvider
		Inherits Core.DirectoriesInner.CodeCaptionPairsDataProvider


		Friend Sub New(BOS As BusinessObjectsServer)
			MyBase.New(BOS)
		End Sub


		Protected Overrides Sub FillData(callback As Core.RowProcessedCallback, ByRef TS() As Byte)
			Dim CCPRow As New Core.DirectoriesInner.CodeCaptionPairsRow
			CCPRow.Code = "1"
			CCPRow.Caption = Resources.Resources.TheCode
			AddRow(CCPRow)

			CCPRow = New Core.DirectoriesInner.CodeCaptionPairsRow
			CCPRow.Code = "2"
			CCPRow.Caption = Resources.Resources.CodeAndCaptionSeparately
			AddRow(CCPRow)

			CCPRow = New Core.DirectoriesInner.CodeCaptionPairsRow
			CCPRow.Code = "3"
			CCPRow.Caption = Resources.Resources.CodeAndCaptionTogether
			AddRow(CCPRow)
		End Sub

	End Class
End Namespace
