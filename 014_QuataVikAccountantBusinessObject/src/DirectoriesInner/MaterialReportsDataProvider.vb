' Builds the list of material reports the current user is allowed to use. Each of five report
' types is checked with AllowOperationOrView(4, type, True). A type is added only when that check
' passes, with its number as the code. If no check passes, the list is empty.
Namespace DirectoriesInner

	Public Class MaterialReportsDataProvider


		Inherits Core.DirectoriesInner.CodeCaptionPairsDataProvider


		Friend Sub New(BOS As BusinessObjectsServer)
			MyBase.New(BOS)
		End Sub

		Protected Overrides Sub FillData(callback As Core.RowProcessedCallback, ByRef TS() As Byte)

			If Me.BOS.CSBase.AllowOperationOrView(4, 131, True) Then
				AddRowInDocumentTypes(131, Resources.Resources.MatRepAvail)
			End If
			If Me.BOS.CSBase.AllowOperationOrView(4, 130, True) Then
				AddRowInDocumentTypes(130, Resources.Resources.MTTurnOver)
			End If
			If Me.BOS.CSBase.AllowOperationOrView(4, 129, True) Then
				AddRowInDocumentTypes(129, Resources.Resources.MaterialTAccount)
			End If
			If Me.BOS.CSBase.AllowOperationOrView(4, 128, True) Then
				AddRowInDocumentTypes(128, Resources.Resources.MTOperations)
			End If
			If Me.BOS.CSBase.AllowOperationOrView(4, 310, True) Then
				AddRowInDocumentTypes(310, Core.Resources.Sales)
			End If
		End Sub

		''' <summary>
		''' Turns one permitted report into a pair whose code is its type number. For example, 131
		''' becomes the row for the availability report.
		''' </summary>
		Private Sub AddRowInDocumentTypes(ByVal ReportType As Integer, ByVal ReportCaption As String)
			Dim CCPRow As New Core.DirectoriesInner.CodeCaptionPairsRow
			CCPRow.Code = ReportType
			CCPRow.Caption = ReportCaption
			AddRow(CCPRow)
		End Sub

	End Class
End Namespace
