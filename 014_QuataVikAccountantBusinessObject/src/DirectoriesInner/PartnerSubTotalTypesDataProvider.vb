' Offers two subtotal groupings for partner data: by partner (code "1") or by account (code "2").
' Both captions come from the shared Core resources.
Imports QuataVik.Core.DirectoriesInner
Namespace DirectoriesInner

	Public Class PartnerSubTotalTypesDataProvider
		Inherits Core.DirectoriesInner.CodeCaptionPairsDataProvider


		Friend Sub New(BOS As BusinessObjectsServer)
			MyBase.New(BOS)
		End Sub

		Protected Overrides Sub FillData(callback As Core.RowProcessedCallback, ByRef TS() As Byte)
			Dim CCPRow As New Core.DirectoriesInner.CodeCaptionPairsRow
			CCPRow.Code = "1"
			CCPRow.Caption = Core.Resources.Partner
			AddRow(CCPRow)

			CCPRow = New Core.DirectoriesInner.CodeCaptionPairsRow
			CCPRow.Code = "2"
			CCPRow.Caption = Core.Resources.Account
			AddRow(CCPRow)
		End Sub

	End Class
End Namespace
