' Lists four reconciliation account kinds as code/caption pairs: CreditAccounts (1),
' GivedPrePayment (2), SaleDBAcc (3) and ReceivedPrePayment (4). The codes are integer literals,
' unlike the string codes of most sibling providers.
Imports QuataVik.Accountant.BusinessObjects.Resources

Namespace DirectoriesInner
	Public Class ReconciliationAccTypesDataProvider

		Inherits Core.DirectoriesInner.CodeCaptionPairsDataProvider

		Friend Sub New(BOS As BusinessObjectsServer)
			MyBase.New(BOS)
		End Sub

		Protected Overrides Sub FillData(callback As Core.RowProcessedCallback, ByRef TS() As Byte)
			Dim CCPRow As New Core.DirectoriesInner.CodeCaptionPairsRow
			CCPRow.Code = 1
			CCPRow.Caption = Resources.Resources.CreditAccounts
			AddRow(CCPRow)

			CCPRow = New Core.DirectoriesInner.CodeCaptionPairsRow
			CCPRow.Code = 2
			CCPRow.Caption = Resources.Resources.GivedPrePayment
			AddRow(CCPRow)

			CCPRow = New Core.DirectoriesInner.CodeCaptionPairsRow
			CCPRow.Code = 3
			CCPRow.Caption = Resources.Resources.SaleDBAcc
			AddRow(CCPRow)

			CCPRow = New Core.DirectoriesInner.CodeCaptionPairsRow
			CCPRow.Code = 4
			CCPRow.Caption = Resources.Resources.ReceivedPrePayment
			AddRow(CCPRow)
		End Sub

	End Class
End Namespace
