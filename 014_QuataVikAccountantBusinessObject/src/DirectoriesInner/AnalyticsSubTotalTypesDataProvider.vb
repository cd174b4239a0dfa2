' Supplies a two-entry code/caption list. Code "1" gets one of two analytic-group captions, chosen
' by the analytic number given to the constructor. Code "2" is always the account caption.
Imports QuataVik.Core.DirectoriesInner
Namespace DirectoriesInner

	Public Class AnalyticsSubTotalTypesDataProvider
		Inherits Core.DirectoriesInner.CodeCaptionPairsDataProvider

		Private mAnalyticNumber As Short
		Friend Sub New(BOS As BusinessObjectsServer, AnalyticNumber As Short)
			MyBase.New(BOS)
			mAnalyticNumber = AnalyticNumber
		End Sub

		Protected Overrides Sub FillData(callback As Core.RowProcessedCallback, ByRef TS() As Byte)
			Dim CCPRow As New Core.DirectoriesInner.CodeCaptionPairsRow
			With CCPRow
				.Code = "1"
				' Only the value 1 selects the first group caption; every other number, such as 0
				' or 2, gets the second.
				If mAnalyticNumber = 1 Then
					.Caption = Resources.Resources.AnalyticGroup1
				Else
					.Caption = Resources.Resources.AnalyticGroup2
				End If
			End With
			AddRow(CCPRow)

			CCPRow = New Core.DirectoriesInner.CodeCaptionPairsRow
			CCPRow.Code = "2"
			CCPRow.Caption = Core.Resources.Account
			AddRow(CCPRow)
		End Sub

	End Class
End Namespace
