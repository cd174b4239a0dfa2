' Builds the list of partner reports the current user is allowed to use. Each of five report types
' is checked with AllowOperationOrView(1, type, True) and added only if allowed. The rows come out
' in check order, not numeric order.
Namespace DirectoriesInner

	Public Class PartnerReportsDataProvider


		Inherits Core.DirectoriesInner.CodeCaptionPairsDataProvider


		Friend Sub New(BOS As BusinessObjectsServer)
			MyBase.New(BOS)
		End Sub

		Protected Overrides Sub FillData(callback As Core.RowProcessedCallback, ByRef TS() As Byte)

			' The checks run in the order 118, 119, 117, 120, 302. Reordering these blocks changes
			' the order the list is shown in.
			If Me.BOS.CSBase.AllowOperationOrView(1, 118, True) Then
				AddRowInDocumentTypes(118, Resources.Resources.OLAPPartRemains)
			End If
			If Me.BOS.CSBase.AllowOperationOrView(1, 119, True) Then
				AddRowInDocumentTypes(119, Resources.Resources.OLAPPartTurnOver)
			End If
			If Me.BOS.CSBase.AllowOperationOrView(1, 117, True) Then
				AddRowInDocumentTypes(117, Resources.Resources.PartTAccount)
			End If
			If Me.BOS.CSBase.AllowOperationOrView(1, 120, True) Then
				AddRowInDocumentTypes(120, Resources.Resources.PartnerEntries)
			End If
			If Me.BOS.CSBase.AllowOperationOrView(1, 302, True) Then
				AddRowInDocumentTypes(302, Resources.Resources.PartnerDraftEntries)
			End If
		End Sub

		''' <summary>
		''' Adds one pair whose code is the report type number. For example, 302 becomes the partner
		''' draft entries row.
		''' </summary>
		Private Sub AddRowInDocumentTypes(ByVal ReportType As Integer, ByVal ReportCaption As String)
			Dim CCPRow As New Core.DirectoriesInner.CodeCaptionPairsRow
			CCPRow.Code = ReportType
			CCPRow.Caption = ReportCaption
			AddRow(CCPRow)
		End Sub
	End Class
End Namespace
