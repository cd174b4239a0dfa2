' Lists three QW operation kinds, keyed by the fixed text codes QWE, QWM and QWO instead of
' numbers. It uses the fCode/fCaption pair row type. The helper turns each code and caption into
' one row, in that order.
Namespace DirectoriesInner

	Public Class QWOperationsDataProvider
		Inherits Core.DirectoriesInner.fCodefCaptionPairsDataProvider


		Friend Sub New(BOS As BusinessObjectsServer)
			MyBase.New(BOS)
		End Sub

		Protected Overrides Sub FillData(callback As Core.RowProcessedCallback, ByRef TS() As Byte)
			AddRowInQWOperations("QWE", BusinessObjects.Resources.Resources.DocQWExploitShort)
			AddRowInQWOperations("QWM", Resources.Resources.ShortQWMOve)
			AddRowInQWOperations("QWO", Resources.Resources.ShortQWOff)
		End Sub

		''' <summary>
		''' Builds one fCode/fCaption row, so the three entries differ only in their arguments.
		''' </summary>
		Private Sub AddRowInQWOperations(ByVal TypeCode As String, ByVal Caption As String)
			Dim CCPRow As New Core.DirectoriesInner.fCodefCaptionPairsRow
			CCPRow.fCode = TypeCode
			CCPRow.fCaption = Caption
			AddRow(CCPRow)
		End Sub
	End Class
End Namespace
