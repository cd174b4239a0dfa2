' Lists income kinds as code/caption pairs: from a supplier with an invoice ("1"), two
' advance-holder acts ("2" and "3"), and from a shop with a check ("4"). The advance-holder
' entries are included only when the constructor flag is true, which is its default.
Namespace DirectoriesInner
	Public Class MTIncomeTypesDataProvider

		Inherits Core.DirectoriesInner.CodeCaptionPairsDataProvider

		Private mIsIncludeAdvanceHolder As Boolean

		Friend Sub New(BOS As BusinessObjectsServer, Optional IsIncludeAdvanceHolder As Boolean = True)
			MyBase.New(BOS)
			mIsIncludeAdvanceHolder = IsIncludeAdvanceHolder
		End Sub

		Protected Overrides Sub FillData(callback As Core.RowProcessedCallback, ByRef TS() As Byte)
			Dim CCPRow As New Core.DirectoriesInner.CodeCaptionPairsRow
			CCPRow.Code = "1"
			CCPRow.Caption = Resources.Resources.FromSuplyerWithInvoice
			AddRow(CCPRow)

			' With the flag off, the list holds only "1" and "4". Codes stay fixed instead of
			' being renumbered.
			If mIsIncludeAdvanceHolder Then
				CCPRow = New Core.DirectoriesInner.CodeCaptionPairsRow
				CCPRow.Code = "2"
				CCPRow.Caption = Resources.Resources.FromAdvanceHolder1Act
				AddRow(CCPRow)

				CCPRow = New Core.DirectoriesInner.CodeCaptionPairsRow
				CCPRow.Code = "3"
				CCPRow.Caption = Resources.Resources.FromAdvanceHolder2Act
				AddRow(CCPRow)
			End If

			CCPRow = New Core.DirectoriesInner.CodeCaptionPairsRow
			CCPRow.Code = "4"
			CCPRow.Caption = Resources.Resources.FromShopWithCheck
			AddRow(CCPRow)
		End Sub

	End Class
End Namespace
