' Lists price kinds as code/caption pairs. Wholesale ("1") and retail ("2") prices with NCC are
' always present. The third entry depends on the constructor flag: wholesale price in currency
' ("3") by default, or average self cost ("4") when built for MT moves. So each fill yields
' exactly three rows.
Imports QuataVik.Core.DirectoriesInner
Namespace DirectoriesInner

	Public Class PriceListTypesDataProvider
		Inherits Core.DirectoriesInner.CodeCaptionPairsDataProvider

		Dim MybForMTMove As Boolean
		Friend Sub New(BOS As BusinessObjectsServer, Optional ByVal bForMTMove As Boolean = False)
			MyBase.New(BOS)
			MybForMTMove = bForMTMove
		End Sub

		Protected Overrides Sub FillData(callback As Core.RowProcessedCallback, ByRef TS() As Byte)
			Dim CCPRow As New Core.DirectoriesInner.CodeCaptionPairsRow
			CCPRow.Code = "1"
			CCPRow.Caption = Resources.Resources.WholeSalePriceWithNCC
			AddRow(CCPRow)

			CCPRow = New Core.DirectoriesInner.CodeCaptionPairsRow
			CCPRow.Code = "2"
			CCPRow.Caption = Resources.Resources.RetailSalePriceWithNCC
			AddRow(CCPRow)

			If MybForMTMove = False Then
				CCPRow = New Core.DirectoriesInner.CodeCaptionPairsRow
				CCPRow.Code = "3"
				CCPRow.Caption = Resources.Resources.WholeSalePriceWithCurrency
				AddRow(CCPRow)
			Else
				CCPRow = New Core.DirectoriesInner.CodeCaptionPairsRow
				CCPRow.Code = "4"
				' The caption is self cost followed by the average caption in parentheses, joined
				' from two resource strings.
				CCPRow.Caption = Core.Resources.SelfCost + " (" + Resources.Resources.Average + ")"
				AddRow(CCPRow)
			End If
		End Sub

	End Class
End Namespace
